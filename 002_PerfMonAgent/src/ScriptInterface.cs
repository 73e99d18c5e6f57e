/*
 * The object the intake page's script calls through window.external. It lets the page hand over or
 * withdraw the upload destination, close the form, open the terms page in a second form, and read
 * the user id and version. The destination set here stays on the form and is read by the monitor
 * after the form closes.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using PerfMonAgent.Utility;

namespace PerfMonAgent
{
    /// <summary>
    /// WebBrowser.ObjectForScripting requires a COM-visible class, or setting it throws.
    /// </summary>
    [ComVisible(true)]
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    public class ScriptInterface
    {
        private BrowserForm m_form;
        private BrowserForm m_popupForm;

        public ScriptInterface(BrowserForm form)
        {
            m_form = form;
            m_popupForm = null;
        }

        /// <summary>
        /// Only stores the values. The upload itself happens in the monitor after the form closes.
        /// </summary>
        public void UploadEtl(string etlUri, string etlSAS)
        {
            m_form.EtlUri = etlUri;
            m_form.EtlSAS = etlSAS;
        }

        /// <summary>
        /// Clearing both values before closing makes the monitor's upload return without sending.
        /// </summary>
        public void Cancel()
        {
            m_form.EtlUri = null;
            m_form.EtlSAS = null;
            m_form.Close();
        }

        public void Close()
        {
            m_form.Close();
        }

        public void ShowTermsPopup()
        {
            UriBuilder terms = null;
            try
            {
                terms = new UriBuilder(Properties.Settings.Default.IntakeHost);
                terms.Path = Properties.Settings.Default.IntakeTermsPath;
                // The popup is a separate modeless window, and a new popup replaces the reference
                // each time.
                m_popupForm = new BrowserForm(terms.Uri);
                m_popupForm.Width = 730;
                m_popupForm.Height = 715;
                m_popupForm.Show();
                m_popupForm.TopMost = true;
                m_popupForm.BringToFront();
                m_popupForm.TopMost = false;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
            }
        }

        public string UserId()
        {
            return m_form.UserId;
        }

        public string Vernum()
        {
            return m_form.Vernum;
        }
    }
}
