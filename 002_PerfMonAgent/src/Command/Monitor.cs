/*
 * Runs as the background monitor process that Start launches. It reads and deletes the config
 * file, then waits until the named stop event is set, the watched process exits or the timeout
 * passes. A worker thread then stops the loggers and gzips the trace, while, only after a stop
 * signal, the main thread shows the intake form. After the thread joins, the compressed trace is
 * uploaded to blob storage when the page supplied a destination. The temporary .gz file is removed
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.IO;
using System.IO.Compression;
using System.Windows.Forms;
using Microsoft.Win32.SafeHandles;
using System.Diagnostics;
using System.Net;
using Microsoft.WindowsAzure.Storage.Blob;
using PerfMonAgent.Utility;
using PerfMonAgent.DataContract;

namespace PerfMonAgent.Command
{
    class Monitor : ICommand
    {
        public virtual int Invoke(Dictionary<int, object> args)
        {
            string configFile = null;
            try
            {
                // A missing /config key throws KeyNotFoundException here, which is logged and
                // leaves configFile null.
                configFile = (string)args[(int)CommandOptions.kConfig];
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
            }
            if (configFile == null)
                return (int)ReturnCode.kInvalidArg;
            Config config = ReadConfig(configFile);
            if (config == null)
                return (int)ReturnCode.kInvalidArg;

            bool userMergedLog = false;
            string etlFileName = null;
            // Without a /file name the trace goes to a random temp name. A user-given name marks
            // the output as the user's, so the .gz is kept at the end.
            if (config.MergedLogFileName == null)
                etlFileName = Path.Combine(Path.GetTempPath(),
                                           Path.GetRandomFileName());
            else
            {
                etlFileName = config.MergedLogFileName;
                userMergedLog = true;
            }
            string compressedFileName = etlFileName + ".gz";

            Process parent = null;
            try
            {
                // GetProcessById throws ArgumentException when no process has that id, for example
                // when it has already exited.
                parent = Process.GetProcessById(config.ProcessId);
            }
            catch (ArgumentException e)
            {
                Logging.ReportException(e);
            }
            if (parent == null)
            {
                Logging.TraceMessage("Monitor, main process not found, exiting monitor");
                return (int)ReturnCode.kInvalidArg;
            }
            // The process handle becomes signaled when the process exits, so wrapping it lets
            // WaitAny treat process exit as an event. Passing false means this wrapper does not
            // close the handle.
            SafeWaitHandle handle =
                new SafeWaitHandle(parent.Handle, false);
            ManualResetEvent parentEvent = new ManualResetEvent(false);
            parentEvent.SafeWaitHandle = handle;

            //If there is plugin stop event set, wait for it instead.
            string pluginEventID = "AcPerfMonAgent" + config.ProcessId;
            // The name matches the one Stop sets for the same pid, so a Stop call in another
            // process wakes this wait. The event is created if it does not exist yet.
            EventWaitHandle pluginEvent = new EventWaitHandle(false,
                                                              EventResetMode.ManualReset,
                                                              pluginEventID);

            bool wasSignaled = false;
            Thread thread = null;
            EtlProcessor p = null;
            try
            {
                Logging.TraceMessage("Monitor is waiting for signal or for main process to exit");
                WaitHandle[] waitHandles = new WaitHandle[] { pluginEvent, parentEvent };
                // WaitAny returns 0 only for the stop event, 1 when the process exits, or
                // WaitTimeout on timeout. So only an explicit stop counts as signaled, and it
                // alone leads to the form and upload.
                wasSignaled = WaitHandle.WaitAny(waitHandles,
                                                 Properties.Settings.Default.MonitorTimeout) == 0;
                // Trace processing starts in every case, including process exit and timeout, so
                // the loggers are stopped even when nothing will be sent.
                p = new EtlProcessor(etlFileName, compressedFileName);
                thread = new Thread(p.DoProcessEtlFiles);
                thread.Start(config);
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return (int)ReturnCode.kInvalidArg;
            }

            BrowserForm browser = null;
            // With DoNotSend no form is created, so browser stays null and the upload below is
            // skipped.
            if (!config.DoNotSend)
            {
                Logging.TraceMessage("Monitor is showing form");
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                browser = new BrowserForm(config.UserId,
                                          config.Vernum);
                browser.Shown += new EventHandler(BrowserForm_Shown);

                if (wasSignaled)
                {
                    // Run blocks until the form closes. By then the page's script has set EtlUri
                    // and EtlSAS through ScriptInterface, or cleared them on cancel.
                    Application.Run(browser);
                }
            }


            // The join follows the form, so the compressed file is complete before the upload
            // reads it. A file that failed to compress is not uploaded.
            thread.Join();

            // The p.Compressed read comes after Join, so it sees the worker's final value.
            if (wasSignaled && !config.DoNotSend && browser != null && p.Compressed)
                UploadEtl(browser.EtlUri, browser.EtlSAS, compressedFileName);

            //cleanup
            if (!userMergedLog)
            {
                // Only the .gz is deleted here. The uncompressed trace was already removed by the
                // worker once compression succeeded.
                try
                {
                    Logging.TraceMessage("Monitor is deleting file " + compressedFileName);
                    File.Delete(compressedFileName);
                }
                catch (Exception e)
                {
                    Logging.ReportException(e);
                }
            }
            return (int)ReturnCode.kOk;
        }

        /// <summary>
        /// Reads the XML config written by Start and then deletes the file, so each config is used
        /// once. On any failure it returns null, and the file is left in place.
        /// </summary>
        private Config ReadConfig(string configFile)
        {
            Config config = new Config();
            try
            {
                Logging.TraceMessage("Monitor is reading config file " + configFile);
                using (FileStream configInput =
                    new FileStream(configFile, FileMode.Open))
                {
                    config = Config.ReadFromStream(configInput);
                }
                Logging.TraceMessage("Monitor is deleting config file " + configFile);
                File.Delete(configFile);
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return null;
            }
            return config;
        }

        private void BrowserForm_Shown(object sender, EventArgs e)
        {
            // Toggling TopMost on and back off brings the window in front of others without
            // keeping it pinned on top.
            Form f = (Form)sender;
            if (f != null)
            {
                f.TopMost = true;
                f.BringToFront();
                f.TopMost = false;
            }
        }

        /// <summary>
        /// The address and SAS token come from the page and are HTML-decoded before use. A
        /// cancelled form leaves them null, so the method returns without uploading. Upload errors
        /// are logged only.
        /// </summary>
        private void UploadEtl(string etlUri, string etlSAS,
                               string etlFileName)
        {
            Logging.TraceMessage("Monitor is uploading etl file " + etlFileName + " to " + etlUri);
            if (etlUri == null || etlSAS == null || etlFileName == null)
                return;
            try
            {
                CloudBlockBlob etlUpload =
                    new CloudBlockBlob(new Uri(WebUtility.HtmlDecode(etlUri)),
                                       new Microsoft.WindowsAzure.Storage.Auth.StorageCredentials(WebUtility.HtmlDecode(etlSAS)));
                using (FileStream stream =
                    new FileStream(etlFileName, FileMode.Open, FileAccess.Read))
                {
                    etlUpload.UploadFromStream(stream);
                }
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
            }
        }

        /// <summary>
        /// Errors are logged and not rethrown; the result tells whether the output was written.
        /// </summary>
        private static bool
        CompressFile(string fileName, string outfilename)
        {
            try
            {
                Logging.TraceMessage("Monitor is compressing etl file " + fileName +
                                     " to " + outfilename);
                using (FileStream sourceStream =
                    new FileStream(fileName, FileMode.Open))
                {
                    using (FileStream destStream = File.Create(outfilename))
                    {
                        using (GZipStream compressStream =
                            new GZipStream(destStream, CompressionMode.Compress))
                        {
                            sourceStream.CopyTo(compressStream);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return false;
            }
            return true;

        }

        /// <summary>
        /// Carries the file names to the worker thread and reports back through Compressed, which
        /// the main thread reads after Join.
        /// </summary>
        private class EtlProcessor
        {
            private string CompressedFileName;
            private string EtlFileName;
            public bool Compressed;

            public EtlProcessor(string etlFileName, string compressedFileName)
            {
                CompressedFileName = compressedFileName;
                EtlFileName = etlFileName;
            }

            //This runs in a separate thread
            public void DoProcessEtlFiles(object data)
            {
                Config config = (Config)data;

                // The loggers are told to write to EtlFileName, which the next line reads as its
                // compression source.
                XPerf.StopRegisteredLoggers(config, EtlFileName, 600000);
                Compressed = CompressFile(EtlFileName, CompressedFileName);
                //cleanup, only once the trace is compressed
                if (Compressed)
                    File.Delete(EtlFileName);
            }
        }
    }
}
