/*
 * Defines the data passed between the agent's steps. Config carries a session from Start to the
 * monitor as XML through a temp file. GetXPerfSettingsFromHost fetches logger settings from the
 * intake host. PluginUpgrade and PluginInfo hold the JSON version-check reply that Upgrade reads.
 */
using System;
using System.Linq;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using PerfMonAgent.Utility;

namespace PerfMonAgent.DataContract
{
    #region Config data types
    /// <summary>
    /// Start fills this in and saves it, and the monitor reads it back. The DataMember names fix
    /// the element names, so renaming a property does not change the stored form.
    /// </summary>
    [DataContract]
    class Config
    {
        [DataMember(Name="UserId")]
        public string UserId { get; set; }

        [DataMember(Name="ProcessId")]
        public int ProcessId { get; set; }

        [DataMember(Name="MergedLogFileName")]
        public string MergedLogFileName { get; set; }

        [DataMember(Name="LoggerSettings")]
        public XPerfSettings LoggerSettings { get; set; }
        
        [DataMember(Name="Platform")]
        public XPerfPlatform Platform { get; set; }

        [DataMember(Name="Vernum")]
        public string Vernum { get; set; }

        [DataMember(Name="DoNotSend")]
        public bool DoNotSend { get; set; }

        public Config()
        {
            // X64 and pid 0 are the defaults. Pid 0 is what BuildConfigData rejects as unset.
            Platform = XPerfPlatform.kX64;
            ProcessId = 0;
        }

        /// <summary>
        /// DataContractSerializer reads XML here, not JSON. The "as" cast gives null if the root is
        /// a different type.
        /// </summary>
        public static Config ReadFromStream(Stream stream)
        {
            DataContractSerializer serializer =
                new DataContractSerializer(typeof(Config));
            return serializer.ReadObject(stream) as Config;
        }

        public static void WriteToStream(Stream stream, Config config)
        {
            DataContractSerializer serializer =
                new DataContractSerializer(typeof(Config));
            serializer.WriteObject(stream, config);
        }

        /// <summary>
        /// Builds the address from the intake host plus XperfArgPath and parses the JSON reply. A
        /// failed request passes on WebMinion's code. A reply that is unreadable or parses to null,
        /// and any exception, all give kNoConfig with settings null.
        /// </summary>
        public static ReturnCode
        GetXPerfSettingsFromHost(out XPerfSettings settings)
        {
            settings = null;
            try
            {
                UriBuilder builder =
                    new UriBuilder(Properties.Settings.Default.IntakeHost);
                builder.Path =
                    Properties.Settings.Default.XperfArgPath;
                Logging.TraceMessage("Getting XPerf settings from " +
                                     builder.Path);
                WebMinion minion = new WebMinion();
                System.Net.WebResponse Response = null;
                ReturnCode minionRC = minion.GetResponse(builder.Uri,
                                                       out Response);
                if (minionRC != ReturnCode.kOk) return minionRC;
                settings = XPerfSettings.ReadFromJSONStream(Response.GetResponseStream());
                Response.Close();
                if (settings == null)
                    return ReturnCode.kNoConfig;
                return ReturnCode.kOk;
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
                return ReturnCode.kNoConfig;
            }
        }
    }
    #endregion

    /// <summary>
    /// The members are private, but DataMember still lets the JSON serializer fill them.
    /// </summary>
    [DataContract]
    public class PluginInfo
    {
        [DataMember(Name="Name")]
        private string Name
        {
            get;
            set;
        }

        [DataMember(Name="CurrentVersion")]
        private string CurrentVersion
        {
            get;
            set;
        }

        [DataMember(Name = "Installer")]
        private string Installer
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Only Newer is read by Upgrade. Model is filled from the reply's "Model" object.
    /// </summary>
    [DataContract]
    public class PluginUpgrade
    {
        [DataMember(Name="Newer")]
        public bool Newer
        {
            get;
            set;
        }

        [DataMember(Name="Model")]
        public PluginInfo Model
        {
            get;
            set;
        }

        public static PluginUpgrade ReadFromJSONStream(Stream JSONStream)
        {
            DataContractJsonSerializer serializer =
                new DataContractJsonSerializer(typeof(PluginUpgrade));
            return serializer.ReadObject(JSONStream) as PluginUpgrade;
        }
    }
}
