/*
 * Turns a parsed action into a new command object, runs it with the parsed options and returns
 * that command's exit code. Each known action is traced before it runs. An action not listed falls
 * back to the usage screen without a trace.
 */
using System.Collections.Generic;
using PerfMonAgent.Utility;

namespace PerfMonAgent.Command
{
    static class CommandDispatcher
    {
        public static int DispatchCommand(CommandAction action,
                                          Dictionary<int, object> args)
        {
            ICommand command = null;
            switch (action)
            {
            case CommandAction.kUsage:
                Logging.TraceMessage("Invoking action 'Usage'");
                command = new Usage();
                break;
            case CommandAction.kStart:
                Logging.TraceMessage("Invoking action 'Start'");
                command = new Start();
                break;
            case CommandAction.kStop:
                Logging.TraceMessage("Invoking action 'Stop'");
                command = new Stop();
                break;
            case CommandAction.kMonitor:
                Logging.TraceMessage("Invoking action 'Monitor'");
                command = new Monitor();
                break;
            case CommandAction.kUpgrade:
                Logging.TraceMessage("Invoking action 'Upgrade'");
                command = new Upgrade();
                break;
            default:
                command = new Usage();
                break;
            }
            // Every branch of the switch assigns command, so Invoke is always reached with a
            // non-null object.
            return command.Invoke(args);
        }
    }
}
