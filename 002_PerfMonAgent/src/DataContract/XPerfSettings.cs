/*
 * Holds the xperf logger settings, read from a JSON object whose "Settings" array maps to
 * XPerfSetting entries.
 */
using System.Runtime.Serialization.Json;
using System.Runtime.Serialization;
using System.IO;

namespace PerfMonAgent.DataContract
{
    [DataContract()]
    class XPerfSettings
    {
        [DataMember(Name="Settings")]
        public XPerfSetting[] Settings { get; set; }


        public static XPerfSettings ReadFromJSONStream(Stream JSONStream)
        {
            var ser = new DataContractJsonSerializer(typeof(XPerfSettings));
            // Malformed JSON throws here, and a missing "Settings" key leaves the array null.
            return (XPerfSettings)ser.ReadObject(JSONStream);
            
        }
    }
}
