using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

// The stand-ins (one xperf session list, one blob store) are shared, so tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PerfMonAgent.Tests
{
    /// <summary>
    /// The run layout and stand-ins that stubs/start.sh lays out and starts before the tests.
    /// </summary>
    static class StandIns
    {
        public static readonly string Run = Path.GetFullPath(
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/run"));
        public const string IntakeHost = "http://127.0.0.1:8642";

        /// <summary>
        /// Points the agent's setting at a host, as AcPerfMonAgent.exe.config does in the run
        /// layout (the test host reads no config of the agent's).
        /// </summary>
        public static void UseIntakeHost(string host)
        {
            Properties.Settings.Default["IntakeHost"] = host;
        }

        public static Process StartCadHost()
        {
            return Process.Start(Path.Combine(Run, "acad", "acad.exe"), "600");
        }

        /// <summary>
        /// Runs the agent from the run layout, as a user would, in the agent's folder unless told
        /// another, with the wevtutil stand-in and the system's folders (not the agent's) on PATH,
        /// its trace file in a fresh ApplicationData folder and a temp folder whose name holds a
        /// space. Returns the exit code.
        /// </summary>
        public static int RunAgent(string args, out string traceFile, string workingDirectory = null)
        {
            var appData = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(appData, "temp folder"));
            var start = new ProcessStartInfo("mono", Path.Combine(Run, "agent", "AcPerfMonAgent.exe") + " " + args);
            start.UseShellExecute = false;
            start.WorkingDirectory = workingDirectory ?? Path.Combine(Run, "agent");
            start.EnvironmentVariables["PATH"] = Path.Combine(Run, "bin") + ":/usr/local/bin:/usr/bin:/bin";
            start.EnvironmentVariables["XDG_CONFIG_HOME"] = appData;
            start.EnvironmentVariables["TMPDIR"] = Path.Combine(appData, "temp folder");
            using (var agent = Process.Start(start))
            {
                agent.WaitForExit();
                traceFile = Path.Combine(appData, "CalreLiaTrace.txt");
                return agent.ExitCode;
            }
        }

        /// <summary>
        /// Waits until the trace file holds the pattern, as it does once a run has ended.
        /// </summary>
        public static string WaitForTrace(string traceFile, string pattern)
        {
            for (int i = 0; i < 600; i++)
            {
                var match = Regex.Match(File.Exists(traceFile) ? File.ReadAllText(traceFile) : "", pattern);
                if (match.Success)
                    return match.Groups[1].Value;
                Thread.Sleep(100);
            }
            throw new TimeoutException(traceFile + " lacks " + pattern);
        }

        public static string RunningSessions()
        {
            var sessions = Path.Combine(Run, "sessions");
            return Directory.Exists(sessions) ? string.Join(",", Directory.GetFiles(sessions)) : "";
        }
    }
}
