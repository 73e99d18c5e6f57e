/*
 * Runs Upgrade against an intake host that offers a newer version, one that offers this build's
 * version, and one that cannot be reached. It checks the return code and whether a BrowserForm
 * opens.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using PerfMonAgent.Command;
using Xunit;

namespace PerfMonAgent.Tests
{
    public class UpgradeTests
    {
        /// <summary>
        /// When a page is expected, it must be closed before Upgrade can return. The host is reset
        /// afterwards, so other tests use the default.
        /// </summary>
        static int Upgrade(string host, bool pageOpens)
        {
            StandIns.UseIntakeHost(host);
            int result = -1;
            var job = Forms.RunSta(() => result = new Upgrade().Invoke(new Dictionary<int, object>()));
            if (pageOpens)
                Forms.Close(Forms.WaitFor<BrowserForm>(f => f is BrowserForm));
            Assert.True(job.Join(30000));
            StandIns.UseIntakeHost(StandIns.IntakeHost);
            return result;
        }

        [Fact]
        public void TheUpgradePageOpensOnlyWhenTheHostHasANewerVersion()
        {
            // The intake stand-in of start.sh offers 1.1.0.0; a second one offers this build's version.
            Assert.Equal((int)ReturnCode.kOk, Upgrade(StandIns.IntakeHost, true));
            var version = typeof(Upgrade).Assembly.GetName().Version;
            // A second intake server on port 8643 reports this assembly's version. The loop waits
            // up to 10 seconds for it to accept connections.
            using (var current = Process.Start("node", Path.Combine(StandIns.Run, "..", "intake.js") + " 8643 " + version))
            {
                for (int i = 0; i < 100; i++)
                {
                    try { new TcpClient("127.0.0.1", 8643).Close(); break; }
                    catch (SocketException) { Thread.Sleep(100); }
                }
                // No page is awaited when the versions match, and the result is still kOk.
                Assert.Equal((int)ReturnCode.kOk, Upgrade("http://127.0.0.1:8643", false));
                current.Kill();
            }
        }

        [Fact]
        public void UpgradeWithTheHostDownGivesInvalidArg()
        {
            // With nothing listening on port 1, Upgrade opens no page and returns kInvalidArg.
            Assert.Equal((int)ReturnCode.kInvalidArg, Upgrade("http://127.0.0.1:1", false));
        }
    }
}
