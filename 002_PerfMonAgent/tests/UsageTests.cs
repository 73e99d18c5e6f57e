/*
 * Dispatches kUsage on an STA thread, reads the text of the message box it shows through
 * reflection, and checks that every mode and option starts an indented line.
 */
using System.Reflection;
using System.Windows.Forms;
using PerfMonAgent.Command;
using Xunit;

namespace PerfMonAgent.Tests
{
    public class UsageTests
    {
        [Fact]
        public void UsageShowsEveryModeAndOptionInAMessageBox()
        {
            int result = -1;
            // Null options are enough for kUsage, and the call returns only after the box is
            // closed.
            var job = Forms.RunSta(() => result = CommandDispatcher.DispatchCommand(CommandAction.kUsage, null));
            var box = Forms.WaitFor<Form>(f => f.GetType().Name == "MessageBoxForm");
            // Mono's message box keeps its text in this field.
            var text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
            Forms.Close(box);
            Assert.True(job.Join(10000));
            Assert.Equal((int)ReturnCode.kOk, result);
            // Each name must follow a newline and two spaces, so it heads its own usage line.
            foreach (var name in new[] { "/start", "/monitor", "/stop", "/upgrade", "/userid=", "/pid=", "/config=", "/platform=", "/vernum=", "/file=", "/donotsend", "/trace", "/?" })
                Assert.Contains("\n  " + name, text);
        }
    }
}
