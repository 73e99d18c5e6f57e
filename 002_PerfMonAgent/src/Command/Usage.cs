/*
 * Builds the help text from localized resource templates and the literal flag names, then shows it
 * in a message box. The options argument is ignored, and it always returns kOk.
 */
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;

namespace PerfMonAgent.Command
{
    class Usage : ICommand
    {
        /// <summary>
        /// These literals are inserted into the resource templates, so the help text stays in step
        /// with the flags that CommandLineParser matches.
        /// </summary>
        const string modeStart = "/start";
        const string modeMonitor = "/monitor";
        const string modeStop = "/stop";
        const string modeUpgrade = "/upgrade";

        const string optionUserid = "/userid";
        const string optionPid = "/pid";
        const string optionConfig = "/config";
        const string optionPlatform = "/platform";
        const string optionVernum = "/vernum";
        const string optionFile = "/file";
        const string optionDonotsend = "/donotsend";
        const string optionTrace = "/trace";
        /// <summary>
        /// "/?" is only shown in the help text. The parser treats it as unknown, which also ends in
        /// this usage screen.
        /// </summary>
        const string optionQM = "/?";

        public virtual int Invoke(Dictionary<int, object> args)
        {
            StringBuilder usage = new StringBuilder();
            usage.AppendLine(LocalResources.Usage);
            usage.AppendLine("PerfMonAgent <MODE> [ /userid=<userid>  /pid=<pid>  /config=<file> ");
            usage.AppendLine("                                               /platform=\"x64|x86\"  /vernum=<vernum> ");
            usage.AppendLine("                                               /donotsend  /file=<filename>  /trace ] ");
            usage.AppendLine("");
            usage.AppendLine(LocalResources.ToolDescription);
            usage.AppendLine("");
            usage.AppendLine(LocalResources.Modes);
            // Each template takes the flag as {0}. Some also take the mode or modes it applies to
            // as {1} and {2}, so the argument count must match the resource's placeholders.
            usage.AppendLine(string.Format(LocalResources.UsageStart, modeStart ));
            usage.AppendLine(string.Format(LocalResources.UsageMonitor, modeMonitor, modeStart));
            usage.AppendLine(string.Format(LocalResources.UsageStop, modeStop ));
            usage.AppendLine(string.Format(LocalResources.UsageUpgrade, modeUpgrade));
            usage.AppendLine("");
            usage.AppendLine(LocalResources.Options);
            usage.AppendLine(string.Format(LocalResources.UsageUserid, optionUserid, modeStart));
            usage.AppendLine(string.Format(LocalResources.UsagePid, optionPid, modeStart, modeStop));
            usage.AppendLine(string.Format(LocalResources.UsageConfig, optionConfig, modeMonitor));
            usage.AppendLine(string.Format(LocalResources.UsagePlatform, optionPlatform));
            usage.AppendLine(string.Format(LocalResources.UsageVernum, optionVernum, modeStart));
            usage.AppendLine(string.Format(LocalResources.UsageFile, optionFile, modeStart));
            usage.AppendLine(string.Format(LocalResources.UsageDonotsend, optionDonotsend, modeStart));
            usage.AppendLine(string.Format(LocalResources.UsageTrace, optionTrace));
            usage.AppendLine("");
            usage.AppendLine(string.Format(LocalResources.UsageQuestionMark, optionQM));
            MessageBox.Show(usage.ToString(), "PerfMonAgent");
            return (int)ReturnCode.kOk;
        }
    }
}
