// Stand-in for the host CAM system: loads a built plug-in, creates each EdgecamEvents class in it
// as the host's plug-in framework would, and raises their events from lines on standard input.
using System;
using System.Linq;
using System.Reflection;
using EdgecamPluginFramework;

static class Program
{
    static void Main(string[] args)
    {
        var plugins = Assembly.LoadFrom(args[0]).GetTypes()
            .Where(t => t.IsSubclassOf(typeof(EdgecamEvents)) && !t.IsAbstract)
            .Select(t => (EdgecamEvents)Activator.CreateInstance(t)).ToList();
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            var w = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var p in plugins)
            {
                bool result;
                if (w.Length == 2 && w[0] == "menu") result = p.RaiseMenuCommand(uint.Parse(w[1]));
                else if (w.Length == 3 && w[0] == "pre") result = p.RaisePreCommand(uint.Parse(w[1]), uint.Parse(w[2]));
                else if (w.Length == 3 && w[0] == "post") result = p.RaisePostCommand(uint.Parse(w[1]), uint.Parse(w[2]));
                else { Console.WriteLine("menu N | pre VERB NOUN | post VERB NOUN"); break; }
                Console.WriteLine(p.Name + ": " + result);
            }
        }
    }
}
