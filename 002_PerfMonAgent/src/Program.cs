/*
 * Runs the agent: parses the command line, turns on tracing when the trace option is present,
 * dispatches the parsed action and returns its code as the exit code. If parsing fails it runs
 * kUsage and exits with kError. Traces are written to disk just before returning.
 */
using System;
using System.Windows.Forms;
using PerfMonAgent.Command;
using System.Diagnostics;
using PerfMonAgent.Utility;
using Microsoft.Win32;

namespace PerfMonAgent
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static int Main()
        {
            // This is needed to convince the browser control to use latest feature set
            Registry.SetValue("HKEY_CURRENT_USER\\SOFTWARE\\Microsoft\\Internet Explorer\\Main\\FeatureControl\\FEATURE_BROWSER_EMULATION",
                "CalreLia.exe", 10001);

            var args = Environment.GetCommandLineArgs();
            var parser = new CommandLineParser();

            var exitCode = (int)ReturnCode.kOk;
            // The trace flag comes from the parsed options, so tracing can only be set up after
            // Parse; until then TraceEnabled is false and TraceMessage writes nothing.
            bool ok = parser.Parse(args);

            Logging.TraceEnabled = parser.Options.ContainsKey((int)CommandOptions.kTrace);
            // TraceEnabled must be set first, since InitTraces creates the listener only when it
            // is true.
            Logging.InitTraces();
            Logging.TraceMessage("Starting CalreLia process " + Process.GetCurrentProcess().Id);

            if (ok)
            {
                exitCode = CommandDispatcher.DispatchCommand(parser.Action, parser.Options);
            }
            else
            {
                // The usage action gets null options and its result is ignored; the exit code is
                // forced to kError, which is 1.
                CommandDispatcher.DispatchCommand(CommandAction.kUsage,null);
                exitCode = (int)ReturnCode.kError;
            }
            Logging.TraceMessage("Stopping CalreLiaProcess " + Process.GetCurrentProcess().Id + " with code " + exitCode);
            // Called last so the stopping message is in the file.
            Logging.FlushTraces();

            return exitCode;
        }
    }
}
