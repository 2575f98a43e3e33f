// Stand-in for the host CAM system's command interfaces PCI and PDI: each command keeps its
// modifiers under a handle, and executing it prints the command instead of running it.
using System;
using System.Collections.Generic;

namespace Edgecam
{
    class CommandTable
    {
        readonly string prefix;
        readonly Dictionary<int, List<string>> commands = new Dictionary<int, List<string>>();
        int last;

        public CommandTable(string prefix) { this.prefix = prefix; }

        public int Init(int verb, int noun)
        {
            lock (commands) { commands[++last] = new List<string> { verb + "," + noun }; return last; }
        }

        public void Clear(int cmd) { lock (commands) commands[cmd].RemoveRange(1, commands[cmd].Count - 1); }
        public void Set(int cmd, int mod, string value) { lock (commands) commands[cmd].Add(mod + "=" + value); }
        public void Free(int cmd) { lock (commands) commands.Remove(cmd); }

        public short Exec(int cmd)
        {
            lock (commands) Console.WriteLine(prefix + " " + string.Join(" ", commands[cmd]));
            return 0;
        }
    }

    public class PCI
    {
        readonly CommandTable commands = new CommandTable("PCI ExecCommand");
        readonly HashSet<int> digInfos = new HashSet<int>();
        int lastDigInfo;

        /// <summary>The host's registry string n, read here from EDGECAM_REGISTRY_n.</summary>
        public string GetRegistryString(int n) => Environment.GetEnvironmentVariable("EDGECAM_REGISTRY_" + n) ?? "";

        public int InitCommand(int verb, int noun) => commands.Init(verb, noun);
        public void ClearMods(int cmd) => commands.Clear(cmd);
        public void SetModifier(int cmd, int mod, string value) => commands.Set(cmd, mod, value);
        public short ExecCommand(int cmd, int digInfo) => commands.Exec(cmd);
        public void FreeCommand(int cmd) => commands.Free(cmd);

        public int InitDigInfo()
        {
            lock (digInfos) { digInfos.Add(++lastDigInfo); return lastDigInfo; }
        }

        public void FreeDigInfo(int digInfo) { lock (digInfos) digInfos.Remove(digInfo); }
        public void SetPackage(int package) => Console.WriteLine("PCI SetPackage " + package);
        public void Response(int value) => Console.WriteLine("PCI Response " + value);
        public void ErrorLevel(int value) => Console.WriteLine("PCI ErrorLevel " + value);
    }
}

namespace PDINet
{
    public class PDI
    {
        static readonly Edgecam.CommandTable commands = new Edgecam.CommandTable("PDI Execute_PAMS_Command");

        public static int Init_PAMS_Command_SW(int flags, int verb, int noun) => commands.Init(verb, noun);
        public static void Clear_PAMS_Mods(int cmd) => commands.Clear(cmd);
        public static void Set_Mod_Def_Value(int cmd, int mod, string value, bool isDefault) => commands.Set(cmd, mod, value);
        public static short Execute_PAMS_Command(int cmd) => commands.Exec(cmd);
    }
}
