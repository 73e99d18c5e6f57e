/*
 * Asks the intake host whether a newer agent exists by sending this assembly's version. When the
 * JSON reply says newer, it shows the upgrade page in a browser form and blocks until the form
 * closes. Any failure is logged and returns kInvalidArg, except a failed request, which returns
 * WebMinion's own code.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using PerfMonAgent.Utility;
using PerfMonAgent.DataContract;

namespace PerfMonAgent.Command
{
    class Upgrade : ICommand
    {
        public virtual int Invoke(Dictionary<int, object> args)
        {
            try
            {
                UriBuilder Builder = new UriBuilder(Properties.Settings.Default.IntakeHost);
                Builder.Path = Properties.Settings.Default.VersionCheckURL;
                string query = String.Format("name=AcPerfMonAgent&version={0}", 
                                            System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
                Builder.Query = query;
                WebMinion minion = new WebMinion();
                System.Net.WebResponse Response = null;
                ReturnCode minionRC = minion.GetResponse(Builder.Uri, out Response);
                if (minionRC != ReturnCode.kOk) return (int)minionRC;
                PluginUpgrade upgrade = PluginUpgrade.ReadFromJSONStream(Response.GetResponseStream());
                Response.Close();
                if (upgrade == null) return (int)ReturnCode.kInvalidArg;
                if (upgrade.Newer)
                {
                    //if there is a newer install available, display the update page
                    Builder.Path = Properties.Settings.Default.VersionUpgradeURL;
                    BrowserForm browser = new BrowserForm(Builder.Uri);
                    Application.Run(browser);
                }
                return (int)ReturnCode.kOk;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return (int)ReturnCode.kInvalidArg;
            }
        }
    }
}
