using System.Runtime.Serialization;

namespace IBM.WMQ
{
    /// <summary>
    /// Channel Exit structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelExit
    {
        /// <summary>
        /// Exit name, as library(function)
        /// </summary>
        [DataMember]
        public string name { get; set; }

        /// <summary>
        /// Data passed to the exit
        /// </summary>
        [DataMember]
        public string userData { get; set; }
    }

    /// <summary>
    /// General Channel structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelGeneral
    {
        /// <summary>
        /// Channel description
        /// </summary>
        [DataMember]
        public string description { get; set; }

        /// <summary>
        /// Maximum message length in bytes
        /// </summary>
        [DataMember]
        public int? maximumMessageLength { get; set; }
    }

    /// <summary>
    /// Channel Compression structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelCompression
    {
        /// <summary>
        /// Header data compression techniques, in order of preference
        /// </summary>
        [DataMember]
        public string [] header { get; set; }

        /// <summary>
        /// Message data compression techniques, in order of preference
        /// </summary>
        [DataMember]
        public string [] message { get; set; }
    }
}
