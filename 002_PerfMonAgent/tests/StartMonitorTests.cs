/*
 * Runs the agent's /start from start to finish against the CAD host process from StandIns and the
 * xperf and wevtutil programs of the run layout. It follows Start, the monitor process Start
 * launches, and their cleanup through the agent's trace file. The tests check the exit code
 * carrying the monitor's pid, the merged and compressed trace, that failed starts leave no logger
 * sessions, and the return code given for each bad argument.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Text.RegularExpressions;
using System.Threading;
using PerfMonAgent.Command;
using Xunit;

namespace PerfMonAgent.Tests
{
    public class StartMonitorTests
    {
        /// <summary>
        /// Starts a trace of a CAD host stand-in, ends that process and waits for the monitor.
        /// Returns the trace file of both runs.
        /// </summary>
        static string TraceUntilExit(string fileOption)
        {
            // Deleting the publishers file first means the provider name found in it later was
            // written by this run's registration.
            File.Delete(Path.Combine(StandIns.Run, "bin", "publishers"));
            using (var cad = StandIns.StartCadHost())
            {
                string trace;
                // fileOption is appended as given, so callers pass either an empty string or text
                // that starts with a space.
                int exitCode = StandIns.RunAgent("/start /userid=U /pid=" + cad.Id + " /platform=x64 /trace" + fileOption, out trace);
                StandIns.WaitForTrace(trace, "(Start found ETL events are not registered)");
                Assert.Contains("Autodesk-AutoCAD", File.ReadAllText(Path.Combine(StandIns.Run, "bin", "publishers")));
                int monitorPid = int.Parse(StandIns.WaitForTrace(trace, "Start started monitor process id (\\d+)"));
                // The exit code is minus the monitor's pid, of which the system keeps the low byte.
                Assert.Equal(-monitorPid & 0xFF, exitCode);
                // The trace must show a command line with -pids set to the CAD host's id, which
                // ties the logging to that process.
                StandIns.WaitForTrace(trace, "( -pids " + cad.Id + " -f )");

                // The monitor deletes the config once read, then starts to wait on the process.
                var config = StandIns.WaitForTrace(trace, "Start is saving config file to (.+)");
                // Polls for up to 10 seconds (100 × 100 ms). The extra second after the loop gives
                // the monitor time to begin its wait before the process is killed.
                for (int i = 0; i < 100 && File.Exists(config); i++)
                    Thread.Sleep(100);
                Thread.Sleep(1000);
                // Ending the CAD host is what makes the monitor stop and log its exit with code 0.
                cad.Kill();
                StandIns.WaitForTrace(trace, "(Stopping CalreLiaProcess " + monitorPid + " with code 0)");
                // After the monitor ends, its config must be gone and no session files may remain
                // in the sessions folder.
                Assert.False(File.Exists(config));
                Assert.Equal("", StandIns.RunningSessions());
                return trace;
            }
        }

        [Fact]
        public void StartTracesUntilTheProcessExitsAndTheMonitorKeepsTheMergedGzip()
        {
            // This is a random name that does not exist yet. With /file, the merged trace is kept
            // as this name plus .gz.
            var file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            TraceUntilExit(" /file=" + file);
            string merged;
            using (var gzip = new GZipStream(File.OpenRead(file + ".gz"), CompressionMode.Decompress))
                merged = new StreamReader(gzip).ReadToEnd();
            File.Delete(file + ".gz");
            // Both the session logger and the kernel logger must appear in the merged text.
            Assert.Contains("AcPerfMonAgentSession: -start AcPerfMonAgentSession -on Autodesk-AutoCAD", merged);
            Assert.Contains("NT Kernel Logger: -on PROC_THREAD", merged);
            // The uncompressed merged file must be gone once the .gz exists, and so must every
            // file named after ' -f ' in the merged text.
            Assert.False(File.Exists(file));
            foreach (Match logger in Regex.Matches(merged, " -f (.+)"))
                Assert.False(File.Exists(logger.Groups[1].Value));
        }

        [Fact]
        public void WithoutFileTheMonitorDeletesTheGzip()
        {
            var trace = TraceUntilExit("");
            // Without /file, the gzip path is read from the monitor's own trace line, and the
            // later deleting line must name that same path.
            var gzip = StandIns.WaitForTrace(trace, "Monitor is compressing etl file .+ to (.+)");
            StandIns.WaitForTrace(trace, "(Monitor is deleting file " + gzip + ")");
            Assert.False(File.Exists(gzip));
        }

        [Fact]
        public void AFailedLoggerOrMonitorStopsTheLoggersStartedBefore()
        {
            // The kernel logger runs already, so the second setting's start fails.
            var kernelTrace = Path.GetTempFileName();
            Process.Start(Path.Combine(StandIns.Run, "win64", "xperf.exe"), "-on PROC_THREAD -f " + kernelTrace).WaitForExit();
            using (var cad = StandIns.StartCadHost())
            {
                string trace;
                // The agent must return kXperfNotStarted while the kernel logger is held by the
                // session started above.
                Assert.Equal((int)ReturnCode.kXperfNotStarted,
                             StandIns.RunAgent("/start /userid=U /pid=" + cad.Id + " /platform=x86", out trace));
                cad.Kill();
            }
            // The sessions folder must be empty after the failed start.
            Assert.Equal("", StandIns.RunningSessions());
            File.Delete(kernelTrace);

            // Started outside the agent's folder, Start finds no AcPerfMonAgent.exe to run as monitor.
            using (var cad = StandIns.StartCadHost())
            {
                string trace;
                Assert.Equal((int)ReturnCode.kErrorStartingMonitor,
                             StandIns.RunAgent("/start /userid=U /pid=" + cad.Id + " /platform=x64 /trace", out trace, StandIns.Run));
                cad.Kill();
                // The config saved for the monitor must be deleted when the monitor cannot be
                // started.
                Assert.False(File.Exists(StandIns.WaitForTrace(trace, "Start is saving config file to (.+)")));
            }
            Assert.Equal("", StandIns.RunningSessions());
        }

        [Fact]
        public void BadStartStopAndMonitorArgumentsGiveTheirCodes()
        {
            StandIns.UseIntakeHost(StandIns.IntakeHost);
            // Start.Invoke is called directly with a complete set of options. Each loop pass drops
            // one of the three and expects kNoConfig.
            var start = new Dictionary<int, object> {
                { (int)CommandOptions.kUserId, "U" }, { (int)CommandOptions.kProcessId, 1 }, { (int)CommandOptions.kPlatform, "x64" } };
            foreach (var missing in new[] { CommandOptions.kUserId, CommandOptions.kProcessId, CommandOptions.kPlatform })
            {
                var args = new Dictionary<int, object>(start);
                args.Remove((int)missing);
                Assert.Equal((int)ReturnCode.kNoConfig, new Start().Invoke(args));
            }
            // An unknown platform gives kNoConfig. With X86, the intake host is then set to port
            // 1, where no server is expected, and Start still gives kNoConfig.
            start[(int)CommandOptions.kPlatform] = "arm";
            Assert.Equal((int)ReturnCode.kNoConfig, new Start().Invoke(start));
            start[(int)CommandOptions.kPlatform] = "X86";
            StandIns.UseIntakeHost("http://127.0.0.1:1");
            Assert.Equal((int)ReturnCode.kNoConfig, new Start().Invoke(start));
            // The host is restored so later tests in this process reach the intake server.
            StandIns.UseIntakeHost(StandIns.IntakeHost);

            // Monitor without kConfig and Stop without kProcessId both return kInvalidArg.
            Assert.Equal((int)ReturnCode.kInvalidArg, new Command.Monitor().Invoke(new Dictionary<int, object>()));
            Assert.Equal((int)ReturnCode.kInvalidArg, new Stop().Invoke(new Dictionary<int, object>()));
        }
    }
}
