/*
 * Drives BrowserForm's script object as the page would. UploadEtl stores the blob URI and SAS on
 * the form, ShowTermsPopup opens a second BrowserForm, and Cancel ends the form's message loop and
 * clears both values.
 */
using System;
using System.Windows.Forms;
using Xunit;

namespace PerfMonAgent.Tests
{
    public class ScriptInterfaceTests
    {
        [Fact]
        public void ThePageScriptReadsAndSetsTheFormsValues()
        {
            StandIns.UseIntakeHost(StandIns.IntakeHost);
            var job = Forms.RunSta(() => Application.Run(new BrowserForm("U", "V")));
            var form = Forms.WaitFor<BrowserForm>(f => f is BrowserForm);
            // The form and its browser are reached only through Invoke, because they belong to the
            // STA thread running Application.Run.
            var script = (ScriptInterface)form.Invoke((Func<object>)(() => form.Browser.ObjectForScripting));
            form.Invoke((Action)(() => script.UploadEtl("uri", "sas")));
            Assert.Equal(new[] { "U", "V", "uri", "sas" }, new[] { script.UserId(), script.Vernum(), form.EtlUri, form.EtlSAS });

            form.Invoke((Action)script.ShowTermsPopup);
            Forms.Close(Forms.WaitFor<BrowserForm>(f => f is BrowserForm && f != form));

            form.Invoke((Action)script.Cancel);
            Assert.True(job.Join(10000));
            Assert.Null(form.EtlUri);
            Assert.Null(form.EtlSAS);
        }
    }
}
