using PerfMonAgent.DataContract;
using System;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace PerfMonAgent.Utility
{
    /// <summary>
    /// Selects the win64 or win32 folder that holds xperf.exe.
    /// </summary>
    public enum XPerfPlatform { kX64 = 0, kX86 }
    static class XPerf
    {

        /// <summary>
        /// Returns true only if xperf exits with code 0 within the timeout in milliseconds. Any
        /// failure, including a missing folder or file, returns false.
        /// </summary>
        public static bool ExecuteXperfWithArgs(string args,XPerfPlatform platform, int timeout = 30000)
        {
            try
            {
                string platformDir;
                switch (platform)
                {
                    case XPerfPlatform.kX64:
                        platformDir = "win64";
                        break;
                    case XPerfPlatform.kX86:
                        platformDir = "win32";
                        break;
                    default:
                        return false;

                }
                // For C:\Tools\bin\agent\CalreLia.exe the search root is C:\Tools\bin, then
                // C:\Tools\bin\win64 for kX64.
                string dirToCheck = Application.ExecutablePath;
                // GO TO bin 
                dirToCheck = Directory.GetParent(Path.GetDirectoryName(dirToCheck)).FullName;

                // Find the platform subdirectory
                dirToCheck = Directory.GetDirectories(dirToCheck, platformDir, SearchOption.TopDirectoryOnly).First();

                // search for the xperf executable
                string xperfExe = Directory.GetFiles(dirToCheck, "xperf.exe", SearchOption.TopDirectoryOnly).First();

                //build a ProcessInfoObject
                ProcessStartInfo pinfo = new ProcessStartInfo(xperfExe, args);
                // UseShellExecute must be false for CreateNoWindow to take effect.
                pinfo.UseShellExecute = false;
                pinfo.CreateNoWindow = true;
                pinfo.WorkingDirectory = dirToCheck;

                // and spawn the process
                Logging.TraceMessage("Executing " + xperfExe + args);

                using (Process p = Process.Start(pinfo))
                {
                    // On timeout the process is killed so a hung xperf does not outlive this agent.
                    p.WaitForExit(timeout);
                    if (p.HasExited == false)
                    {
                        Logging.TraceMessage("Timeout waiting to start " + xperfExe);
                        p.Kill();
                        return false;
                    }
                    Logging.TraceMessage("Exited with code " + p.ExitCode + " " + xperfExe);
                    return p.ExitCode == 0;
                }
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return false;
            }
        }
        ///
        /// Stop the currently registered loggers and save the merged results in 
        /// an etl file
        /// 
        /// Returns null if there was a failure or the name of the file if not.
        public static string StopRegisteredLoggers(Config config,string etlFileName, int timeout)
        {
            Logging.TraceMessage("Stopping registered loggers");
            if (etlFileName == null)
            {
                 // Without a name, the merged trace goes to a random file in the temp folder, and
                 // the caller learns the path from the return value.
                 etlFileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            }

            try
            {
                var sb = new StringBuilder();
                // calling xperf with the name of the logger stops it
                foreach (var setting in config.LoggerSettings.Settings)
                {
                    // Settings whose Arg uses $(ThisLoggerName) are stopped by name, and the
                    // others add a bare -stop. With named logger A and one other setting the
                    // arguments become " -stop A -stop  -d "file"".
                    var loggerMatch = ((setting.Arg.Contains("$(ThisLoggerName)")) ? setting.Name : "");
                    sb.AppendFormat(" -stop {0}", loggerMatch);
                }
                // merge when we stop
                sb.AppendFormat(" -d \"{0}\"", etlFileName.Replace("\"", ""));
                // and actually do the ball
                if (! ExecuteXperfWithArgs(sb.ToString(), config.Platform, timeout))
                {
                    // When stopping or merging fails, the per-logger files are left in place.
                    return null;
                }
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return null;
            }
            // now delete the originals
            foreach (var setting in config.LoggerSettings.Settings)
            {
                try
                {
                    Logging.TraceMessage("Deleting file " + setting.LogFileName);
                    // Each delete is tried on its own, so one failure neither stops the rest nor
                    // changes the result.
                    File.Delete(setting.LogFileName);
                }
                catch (Exception e)
                {
                    Logging.ReportException(e);
                }
            }

            return etlFileName;
        }
    }
}
