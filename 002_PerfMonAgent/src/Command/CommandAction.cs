/*
 * Actions a parsed command line selects; Main dispatches kUsage when parsing fails.
 */
namespace PerfMonAgent.Command
{
    enum CommandAction
    {
        kUsage = 0,
        kStart,
        kStop,
        kMonitor,
        kUpgrade,
    }
}
