using System.Runtime.Serialization;

namespace PerfMonAgent.DataContract
{
    /// <summary>
    /// One logger entry read from JSON. The member names fix the JSON keys "Name", "Arg" and
    /// "LogFileName".
    /// </summary>
    [DataContract()]
    public class XPerfSetting
    {
        ///
        ///The name of the keyword
        ///
        [DataMember(Name = "Name")]
        public string Name { get; set;}

        ///
        ///The arguments to pass to xperf for setting this event.
        ///
        [DataMember(Name = "Arg")]
        public string Arg { get; set; }

        ///
        /// The name of the file to log
        ///
        [DataMember(Name = "LogFileName")]
        public string LogFileName { get; set; }
    }
}
