// Stand-in for the host CAM system's plug-in framework: the events a plug-in handles, and a way for
// the host to raise each one and get the handler's result back.
namespace EdgecamPluginFramework
{
    public delegate bool CommandHandler(uint verb, uint noun);
    public delegate bool MenuCommandHandler(uint cmd);

    public abstract class EdgecamEvents
    {
        public abstract string Name { get; }
        public event CommandHandler PreCommand;
        public event CommandHandler PostCommand;
        public event MenuCommandHandler MenuCommand;

        public bool RaisePreCommand(uint verb, uint noun) => PreCommand == null || PreCommand(verb, noun);
        public bool RaisePostCommand(uint verb, uint noun) => PostCommand == null || PostCommand(verb, noun);
        public bool RaiseMenuCommand(uint cmd) => MenuCommand == null || MenuCommand(cmd);
    }
}
