/*
 * Begins a tracing session for a given process. It checks or registers the event provider, fetches
 * logger settings from the intake host, and starts one logger per setting with its own temp output
 * file. It then saves the whole config to a temp file and launches this executable in /monitor
 * mode to pick it up. On success it returns the monitor's process id negated. Every failure path
 * stops any started loggers before returning a ReturnCode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using PerfMonAgent.Utility;
using PerfMonAgent.DataContract;
using System.Diagnostics;
using System.IO;

namespace PerfMonAgent.Command
{
    public class Start : ICommand
    {
        public virtual int Invoke(Dictionary<int, object> args)
        {
            Config config = null;
            // On failure config is null, so the early return avoids the dereferences below.
            ReturnCode rc = BuildConfigData(args, out config);
            if (rc != ReturnCode.kOk) return (int)rc;
            // The provider is registered only when the lookup says it is missing, and registration
            // needs the target process's install folder.
            if (!EtlEventsRegistered())
            {
                if (!RegisterETLEvents(config.ProcessId))
                    return (int)ReturnCode.kNoEventManifest;
            }
            // $(ThisPid) stays the same for every logger, and $(ThisLoggerName) is overwritten
            // with each setting's name before substitution.
            var substituteParams = new Dictionary<string, string>();
            substituteParams.Add("$(ThisPid)",
                                 config.ProcessId.ToString());
            substituteParams.Add("$(ThisLoggerName)", "");
            int ec = 0;
            foreach (XPerfSetting set in config.LoggerSettings.Settings)
            {
                // Each logger gets its own random temp file. The name is stored on the setting, so
                // it is saved in the config the monitor reads.
                set.LogFileName = Path.Combine(Path.GetTempPath(),
                                    Path.GetRandomFileName());
                substituteParams["$(ThisLoggerName)"] = set.Name;

                StringBuilder xperfCommandLine = 
                    new StringBuilder(SubstituteXperfParams(set.Arg,
                                                            substituteParams));
                // For example, an Arg of "-start $(ThisLoggerName) -pids $(ThisPid)" with name
                // "L1" and pid 1234 becomes "-start L1 -pids 1234 -f "C:\Temp\abc.tmp"".
                xperfCommandLine.AppendFormat(" -f \"{0}\"", set.LogFileName);


                // The first logger that fails to start ends the loop. Those already started are
                // stopped in the error path below.
                if (!XPerf.ExecuteXperfWithArgs(xperfCommandLine.ToString(),
                                                config.Platform, 30000))
                {
                    ec = (int)ReturnCode.kXperfNotStarted;
                    break;
                }
            }
            string configFile = Path.Combine(Path.GetTempPath(),
                                             Path.GetRandomFileName());
            try
            {
                Logging.TraceMessage("Start is saving config file to " + configFile);
                // CreateNew throws if the random name already exists, and that is reported as
                // kInvalidFileName.
                using (FileStream configOut =
                    new FileStream(configFile, FileMode.CreateNew))
                {
                    Config.WriteToStream(configOut, config);
                }
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                ec = (int)ReturnCode.kInvalidFileName;
            }

            if (ec != 0)
            {
                Logging.TraceMessage("Start is aborting due to error code " + ec);
                //clean up anything started! If we have failed, return failure.
                string etlFile =
                    XPerf.StopRegisteredLoggers(config,
                                                null,
                                                60000);
                // With no output name passed, the call may return a trace file. If it does, the
                // file is deleted, since nothing will process it.
                if (etlFile != null)
                    File.Delete(etlFile);
                return ec;
            }

            Process agent = null;
            try
            {
                string agentArgs =
                    String.Format("/monitor /config=\"{0}\"",
                                    configFile);
                if (Logging.TraceEnabled)
                {
                    // Tracing is passed on so the monitor process logs the same way as this one.
                    agentArgs += " /trace";
                }
                Logging.TraceMessage("Start is invoking the monitor with args " + agentArgs);
                ProcessStartInfo agentStart =
                    new ProcessStartInfo("AcPerfMonAgent.exe",
                                         agentArgs);
                agentStart.UseShellExecute = false;
                agent = Process.Start(agentStart);
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
            }
            // The pid is negated so callers can tell a started monitor apart from a ReturnCode.
            // For example, monitor pid 4242 gives -4242.
            if (agent != null && !agent.HasExited)
            {
                Logging.TraceMessage("Start started monitor process id " + agent.Id);
                return -agent.Id;
            }
            if (agent != null)
                Logging.TraceMessage("Start failed to start monitor process, monitor exited with " + agent.ExitCode);
            // Without a monitor, the loggers are stopped here and the config file is removed.
            string monitorlessEtl = XPerf.StopRegisteredLoggers(config, null, 60000);
            if (monitorlessEtl != null)
                File.Delete(monitorlessEtl);
            File.Delete(configFile);
            return (int)ReturnCode.kErrorStartingMonitor;
        }

        /// <summary>
        /// UserId, ProcessId and Platform are required. A missing key or a wrong type throws, is
        /// logged and ends in kNoConfig. Vernum, File and DoNotSend default to null, null and
        /// false. Logger settings come from the intake host, and an empty list is also kNoConfig.
        /// </summary>
        private ReturnCode BuildConfigData(Dictionary<int, object> args,
                                           out Config config)
        {
            config = new Config();
            try
            {
                config.UserId = (string)args[(int)CommandOptions.kUserId];
                config.ProcessId = (int)args[(int)CommandOptions.kProcessId];
                if (args.ContainsKey((int)CommandOptions.kVernum))
                    config.Vernum = (string)args[(int)CommandOptions.kVernum];
                else
                    config.Vernum = null;
                if (args.ContainsKey((int)CommandOptions.kFile))
                    config.MergedLogFileName =
                        (string)args[(int)CommandOptions.kFile];
                else
                    config.MergedLogFileName = null;
                if (args.ContainsKey((int)CommandOptions.kDoNotSend))
                    config.DoNotSend = (bool)args[(int)CommandOptions.kDoNotSend];
                else
                    config.DoNotSend = false;
                // Platform is compared after upper-casing, so "x64" and "X64" both match. Any
                // other value nulls config and yields kNoConfig.
                if (args[(int)CommandOptions.kPlatform].ToString().ToUpper().CompareTo("X86") == 0)
                    config.Platform =
                        XPerfPlatform.kX86;
                else if (args[(int)CommandOptions.kPlatform].ToString().ToUpper().CompareTo("X64") == 0)
                    config.Platform =
                        XPerfPlatform.kX64;
                else
                    config = null;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                config = null;
            }
            // A pid of 0 is rejected as well as an empty user id.
            if (config == null || config.UserId == null ||
                config.UserId.Length == 0 || config.ProcessId == 0)
                return ReturnCode.kNoConfig;
            XPerfSettings settings = null;
            ReturnCode rc = Config.GetXPerfSettingsFromHost(out settings);
            if (rc != ReturnCode.kOk)
            {
                config = null;
                return rc;
            }
            if (settings.Settings.Length == 0)
            {
                config = null;
                return ReturnCode.kNoConfig;
            }
            else
            {
                config.LoggerSettings = settings;
                return ReturnCode.kOk;
            }
        }

        /// <summary>
        /// Replaces every occurrence of each key with its value. The keys are replaced one after
        /// another, so a value containing another key's text could be replaced again.
        /// </summary>
        private string SubstituteXperfParams(string args,
                                             IDictionary<string, string> parameters)
        {
            StringBuilder outputArgs = new StringBuilder(args);
            foreach (string key in parameters.Keys)
            {
                outputArgs.Replace(key, parameters[key]);
            }
            return outputArgs.ToString();
        }

        /// <summary>
        /// Asks wevtutil for the provider's publisher details, where exit code 0 means it is
        /// registered. A hang past 10 seconds kills the tool and counts as not registered.
        /// </summary>
        private bool EtlEventsRegistered()
        {
            ProcessStartInfo findEvent =
                new ProcessStartInfo("wevtutil.exe");
            //the Autodesk-AutoCAD provider will be registered only if we have run the
            //registration batch file acad-etw.bat
            findEvent.Arguments = "gp " + "Autodesk-AutoCAD";
            findEvent.UseShellExecute = false;
            findEvent.CreateNoWindow = true;
            try
            {
                Logging.TraceMessage("Start is checking if ETL events are registered");
                Process findAcad = Process.Start(findEvent);
                if (!findAcad.WaitForExit(10000))
                {
                    findAcad.Kill();
                    return false;
                }
                Logging.TraceMessage(String.Format("Start found ETL events are {0} registered", findAcad.ExitCode == 0 ?
                                    "" : "not"));
                return findAcad.ExitCode == 0;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return false;
            }
        }

        /// <summary>
        /// Looks for acad-etw.bat in the folder of the target process's executable and runs it with
        /// /register from that folder. Any exit within 30 seconds counts as success, whatever its
        /// exit code. A timeout kills the batch and returns false.
        /// </summary>
        private bool RegisterETLEvents(int processId)
        {
            //find the path of the acad-etw.bat started process (acad.exe) and
            //run the batch file
            try
            {
                Logging.TraceMessage(String.Format("Start is registering ETL events for process {0}", 
                                                    processId));
                Process acadProcess = Process.GetProcessById(processId);
                if (acadProcess == null) return false;
                string path = Path.GetDirectoryName(acadProcess.MainModule.FileName);
                string[] files = Directory.GetFiles(path, "acad-etw.bat");
                string batchFile = null;
                if (files.Length > 0) batchFile = files[0];
                else
                {
                    Logging.TraceMessage("Start did not find acad.etw.bat");
                    return false;
                }
                ProcessStartInfo regCmd =
                    new ProcessStartInfo(batchFile);
                regCmd.WorkingDirectory = path;
                regCmd.Arguments = "/register";
                regCmd.UseShellExecute = false;
                regCmd.CreateNoWindow = true;
                Logging.TraceMessage(String.Format("Start is starting acad-etw.bat from {0}",
                                                    regCmd.WorkingDirectory));
                Process reg = Process.Start(regCmd);
                if (!reg.WaitForExit(30000))
                {
                    Logging.TraceMessage("Start failed to register ETL events, timeout");
                    reg.Kill();
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
            }
            return false;
        }
    }
}
