/*
 * Hosts a web page in a form and gives that page's script a ScriptInterface bound to the form. One
 * constructor builds the intake address from settings and keeps the user id and version number for
 * the script to read. The other opens a given address. The script writes EtlUri and EtlSAS, and
 * the monitor reads them after the form closes.
 */
using System;
using System.Windows.Forms;
using PerfMonAgent.Utility;

namespace PerfMonAgent
{
    public partial class BrowserForm : Form
    {
        public BrowserForm(string userid, string vernum)
        {
            InitializeComponent();
            UserId = userid;
            Vernum = vernum;
            m_browser.ObjectForScripting = new ScriptInterface(this);
            UriBuilder intake = null;
            try
            {
                intake = new UriBuilder(Properties.Settings.Default.IntakeHost);
                intake.Path = Properties.Settings.Default.IntakePath;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                // A malformed host or path setting is logged, and the form still opens, navigating
                // to a default UriBuilder's address instead.
                intake = new UriBuilder();
            }
            m_browser.Navigate(intake.Uri);
        }

        public BrowserForm(Uri uri)
        {
            InitializeComponent();
            m_browser.ObjectForScripting = new ScriptInterface(this);
            m_browser.Navigate(uri);
        }

        public WebBrowser Browser
        {
            get { return m_browser; }
        }

        public string UserId { get; private set; }

        public string Vernum { get; private set; }

        public string EtlUri { get; set; }

        public string EtlSAS { get; set; }
    }
}
