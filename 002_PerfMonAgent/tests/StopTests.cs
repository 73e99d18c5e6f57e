/*
 * Runs Monitor and Stop against a config the test writes, then acts on the report page through its
 * script object. The tests check upload, cancel, DoNotSend, and a gzip that cannot be written.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using PerfMonAgent.Command;
using PerfMonAgent.DataContract;
using Xunit;

namespace PerfMonAgent.Tests
{
    /// <summary>
    /// Named events do not cross processes under Mono, so Stop and the Monitor it wakes run in
    /// this one process. Here XPerf finds no xperf beside the test host (it looks beside
    /// Application.ExecutablePath), so the merged trace file is written in its place.
    /// </summary>
    public class StopTests
    {
        /// <summary>
        /// Writes a config naming a small text file as the merged trace and the CAD host's pid,
        /// runs Monitor on an STA thread, then calls Stop for that pid. If page is given, it acts
        /// on the report page before the monitor is awaited. gzipBlocked puts a directory where the
        /// .gz would go. Returns the .gz path.
        /// </summary>
        static string MonitorUntilStopped(bool doNotSend, Action<ScriptInterface> page, bool gzipBlocked = false)
        {
            StandIns.UseIntakeHost(StandIns.IntakeHost);
            var file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            // Any content works here, because the upload test compares the blob with the .gz
            // bytes, not with this text.
            File.WriteAllText(file, "merged trace");
            if (gzipBlocked)
                Directory.CreateDirectory(file + ".gz");
            var configFile = Path.GetTempFileName();
            using (var cad = StandIns.StartCadHost())
            {
                // DoNotSend in the config decides whether the report page is used. The logger
                // settings list is left empty.
                using (var stream = File.Create(configFile))
                    Config.WriteToStream(stream, new Config {
                        UserId = "U", ProcessId = cad.Id, MergedLogFileName = file, DoNotSend = doNotSend,
                        LoggerSettings = new XPerfSettings { Settings = new XPerfSetting[0] } });
                int result = -1;
                var monitor = Forms.RunSta(() => result = new Command.Monitor().Invoke(
                    new Dictionary<int, object> { { (int)CommandOptions.kConfig, configFile } }));
                // Stop is called only after the monitor has deleted the config, waiting up to 10
                // seconds, which shows the monitor has read it.
                for (int i = 0; i < 100 && File.Exists(configFile); i++)
                    Thread.Sleep(100);
                Assert.Equal((int)ReturnCode.kOk, new Stop().Invoke(
                    new Dictionary<int, object> { { (int)CommandOptions.kProcessId, cad.Id } }));
                if (page != null)
                {
                    var form = Forms.WaitFor<BrowserForm>(f => f is BrowserForm);
                    // page runs on the form's thread through Invoke, as the page's script would.
                    form.Invoke((Action)(() => page((ScriptInterface)form.Browser.ObjectForScripting)));
                }
                // Waits up to 60 seconds. The monitor must return kOk in every case, including
                // when the gzip cannot be written.
                Assert.True(monitor.Join(60000));
                Assert.Equal((int)ReturnCode.kOk, result);
                cad.Kill();
            }
            // The merged trace is deleted only once it is compressed.
            Assert.Equal(gzipBlocked, File.Exists(file));
            // The returned path is the merged name plus .gz, whether or not a file was written
            // there.
            return file + ".gz";
        }

        /// <summary>
        /// A fresh blob URI and SAS, as the report page hands them to its script.
        /// </summary>
        static CloudBlockBlob NewUpload(out string uri, out string sas)
        {
            // The create page embeds "uri":"…","sas":"…", which the regex pulls out. The blob
            // object uses the development storage credentials, so the test can read it back
            // without the SAS.
            var page = new WebClient().DownloadString(StandIns.IntakeHost + "/Report/Create");
            var upload = Regex.Match(page, "\"uri\":\"([^\"]+)\",\"sas\":\"([^\"]+)\"");
            uri = upload.Groups[1].Value;
            sas = upload.Groups[2].Value;
            return new CloudBlockBlob(new Uri(uri), CloudStorageAccount.DevelopmentStorageAccount.Credentials);
        }

        [Fact]
        public void StopShowsTheReportPageAndSendUploadsTheGzip()
        {
            string uri, sas;
            var blob = NewUpload(out uri, out sas);
            // UploadEtl followed by Close sends the gzip, and the blob's bytes must equal the .gz
            // left on disk.
            var gzip = MonitorUntilStopped(false, script => { script.UploadEtl(uri, sas); script.Close(); });
            var uploaded = new MemoryStream();
            blob.DownloadToStream(uploaded);
            Assert.Equal(File.ReadAllBytes(gzip), uploaded.ToArray());
            File.Delete(gzip);
        }

        [Fact]
        public void CancelOnTheReportPageUploadsNothing()
        {
            string uri, sas;
            var blob = NewUpload(out uri, out sas);
            // Cancel after UploadEtl must leave the gzip on disk and create no blob.
            var gzip = MonitorUntilStopped(false, script => { script.UploadEtl(uri, sas); script.Cancel(); });
            Assert.True(File.Exists(gzip));
            Assert.False(blob.Exists());
            File.Delete(gzip);
        }

        [Fact]
        public void AGzipThatCannotBeWrittenKeepsTheTrace()
        {
            // With DoNotSend and a blocked .gz, the test removes the directory and the kept merged
            // trace itself. ChangeExtension with null strips .gz to get the merged name.
            var gzip = MonitorUntilStopped(true, null, true);
            Directory.Delete(gzip);
            File.Delete(Path.ChangeExtension(gzip, null));
        }

        [Fact]
        public void DoNotSendShowsNoReportPage()
        {
            // With DoNotSend no form is awaited, yet the gzip must still be written.
            var gzip = MonitorUntilStopped(true, null);
            Assert.True(File.Exists(gzip));
            File.Delete(gzip);
        }
    }
}
