using System.Runtime.Serialization;
using System.Collections.Generic;

namespace IBM.WMQ
{
    /// <summary>
    /// Channel Exits structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelExits
    {
       /// <summary>
       /// Receive exits
       /// </summary>
       [DataMember]
       public JSONChannelExit [] receive { get; set; }

       /// <summary>
       /// Send exits
       /// </summary>
       [DataMember]
       public JSONChannelExit [] send { get; set; }

       /// <summary>
       /// Security exit
       /// </summary>
       [DataMember]
       public JSONChannelExit security { get; set; }
    }

    /// <summary>
    /// Channel Timing structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelTimestamps
    {
        /// <summary>
        /// Time and data of last alteration of channel in format of `yyyy-MM-ddTHH:mm:ss.fffZ`
        /// where the Z character is UTC
        /// Documentation shows `lastAltered` but server returns `altered` 
        /// </summary>
        [DataMember]
        public string altered { get; set; }
    }

    /// <summary>
    /// Port Range as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelPortRange
    {
        /// <summary>
        /// Lowest port number
        /// </summary>
        [DataMember]
        public int? low { get; set; }

        /// <summary>
        /// Highest port number
        /// </summary>
        [DataMember]
        public int? high { get; set; }
    }

    /// <summary>
    /// Local address details as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelLocalAddress
    {
        /// <summary>
        /// IP to which the channel gives affinity  - either IPv4 or IPv6
        /// Exactly how they are specified will depend on your network configuration
        /// Spaces and wildcard characters are not permitted.
        /// </summary>
        [DataMember]
        public string host { get; set; }

        /// <summary>
        /// TCP/IP port or service name
        /// </summary>
        [DataMember]
        public int? port { get; set; }

        /// <summary>
        /// For local addresses - could contain JSONChannelPortRange
        /// </summary>
        [DataMember]
        public JSONChannelPortRange portRange { get; set; }
    }

    /// <summary>
    /// Connection management details as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelConnectionManagement
    {
        /// <summary>
        /// Maximum number of allowable concurrent conversations on a single channel
        /// Range 1 - 999
        /// </summary>
        [DataMember]
        public int? sharingConversations { get; set; }

        /// <summary>
        /// The relative proportion of client connections arriving that are allocated to this
        /// queue manager group.
        /// Range 0 - 99
        /// </summary>
        [DataMember]
        public int? clientWeight { get; set; }

        /// <summary>
        /// Enable client connection affinity for separate channels
        /// Either "preferred" or "none"
        /// </summary>
        [DataMember]
        public string affinity { get; set; }

        /// <summary>
        /// Specifies whether a client channel with a shared conversation automatically reconnects to
        /// the same queue manager, if that queue manager fails and is restarted.
        /// one of "enabled", "disabled" or "qmgr"
        /// </summary>
        [DataMember]
        public string defaultReconnect { get; set; }

        /// <summary>
        /// Specifies the time, in seconds, that the client waits before it attempts to reconnect
        /// automatically after a connection is broken.
        /// Range 0 - 999999999
        /// </summary>
        [DataMember]
        public int? disconnectInterval { get; set; }

        /// <summary>
        /// The approximate time in seconds between heartbeat flows. A heartbeat flow is sent from the
        /// sending end of a channel to let the receiving end know that it is still active. This might
        /// free a batch that the receiving end was waiting on.
        /// Range 0 - 999999 where 0 means no heartbeat is sent
        /// Zero is the suggested value when the client is being run in a controlled environment where
        /// no network outages are expected.
        /// eg: MQI channel clients accessing zOS queue manager over TCPIP via dedicated network
        /// </summary>
        [DataMember]
        public int? heartbeatInterval { get; set; }

        /// <summary>
        /// Timeout, in seconds, used on all subsequent MQGET calls made using this connection.
        /// Value ignored if connection was not made in client mode
        /// Value is truncated at channel heartbeatInterval
        /// Range -1 (system default of 0) or 1 - 999999 seconds
        /// </summary>
        [DataMember]
        public int? keepAliveInterval { get; set; }

        /// <summary>
        /// Specifies the local address details to be used for outbound connections.
        /// </summary>
        [DataMember]
        public JSONChannelLocalAddress [] localAddress { get; set; }

        /// <summary>
        /// Checks missing or null optional parameters - set to documented default
        /// </summary>
        /// <param name="c"> Default streaming context</param>
        [OnDeserialized()]
        private void OnDeserialized(StreamingContext c)
        {
            // Runs after the DataContract serializer fills this object. Any member absent from the
            // JSON, or given as JSON null, is still null here, and these lines replace it with a
            // fixed default. Values present in the JSON are kept as they are, with no range
            // checks, so an out-of-range value from the server passes through unchanged. After
            // this method none of these seven members is null, so callers can read .Value without
            // checking HasValue. A missing sharingConversations becomes 10.
            sharingConversations = (sharingConversations == null) ? 10 : sharingConversations;
            // A missing clientWeight becomes 0, the bottom of its 0 - 99 range.
            clientWeight = (clientWeight == null) ? 0 : clientWeight;
            // A missing affinity becomes "preferred", one of the two values listed for this
            // member.
            affinity = (affinity == null) ? "preferred" : affinity; 
            // A missing defaultReconnect becomes "no". Any code that compares this string must
            // accept "no" as well as the values returned by the server.
            defaultReconnect = (defaultReconnect == null) ? "no" : defaultReconnect; 
            // A missing disconnectInterval becomes 0 seconds.
            disconnectInterval = (disconnectInterval == null) ?  0 : disconnectInterval;
            // A missing heartbeatInterval becomes 300 seconds. A value of 0 sent by the server is
            // kept and means no heartbeat. It is not replaced, because only null is replaced.
            heartbeatInterval = (heartbeatInterval == null) ? 300 : heartbeatInterval;
            // A missing keepAliveInterval becomes -1, the value this member uses for the system
            // default. Code that reads it must treat -1 as a marker and not as a real number of
            // seconds.
            keepAliveInterval = (keepAliveInterval == null) ? -1 : keepAliveInterval;
        }
    }

    /// <summary>
    /// Transmission Security details as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelTransmissionSecurity
    {
        /// <summary>
        /// Specifies the CipherSpec: Use with SSL/TLS
        /// One from LOCAL \ ANY \ &lt;cipherspec&gt;
        /// </summary>
        [DataMember]
        public string cipherSpecification { get; set; }

        /// <summary>
        /// Certificate label of specific certs to use
        /// </summary>
        [DataMember]
        public string certificateLabel { get; set; }
    }

    /// <summary>
    /// Connection details as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelConnection
    {
        /// <summary>
        /// Specifies the target IP address: IPv4 dotted decimal or IPV6 hexadecimal notation
        /// </summary>
        [DataMember]
        public string host { get; set; }

        /// <summary>
        /// Specifies the TCP/IP port number or service name
        /// </summary>
        [DataMember]
        public int? port { get; set; }
    }

    /// <summary>
    /// Channel Client Connection structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelClientConnection
    {
        /// <summary>
        /// Communication Details for Client - could contain JSONChannelConnection[]
        /// </summary>
        [DataMember]
        public JSONChannelConnection [] connection { get; set; }

        /// <summary>
        /// Remote queue manager name
        /// </summary>
        [DataMember]
        public string queueManager { get; set; }
    }

    /// <summary>
    /// Individual Channel structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannel
    {
        /// <summary>
        /// Channel Name
        /// </summary>
        [DataMember]
        public string name { get; set; }

        /// <summary>
        /// Channel Type - will be one of
        /// <para>CLNTCONN Client Connection</para>
        /// <para>SVRCONN Server Connection</para>
        /// <para>RCVR Receiver</para>
        /// <para>SENDER Sender</para>
        /// <para>RQSTR Requester</para>
        /// <para>CLUSSDR  Cluster-sender</para>
        /// <para>CLUSRCVR Cluster-receiver</para>
        /// <para>MQTT  MQTT</para>
        /// <para>SERVER Server</para>
        /// <para>AMQP  AMQP cloud channel</para>
        /// </summary>
        [DataMember]
        public string type { get; set; }

        /// <summary>
        /// Compression Technique Configuration
        /// </summary>
        [DataMember]
        public JSONChannelCompression compression {get; set; }

        /// <summary>
        /// General Channel Configuration
        /// </summary>
        [DataMember]
        public JSONChannelGeneral general {get; set; }

        /// <summary>
        /// Channel Exits Configuration
        /// </summary>
        [DataMember]
        public JSONChannelExits exits {get; set; }

        /// <summary>
        /// Channel Timestamps
        /// </summary>
        [DataMember]
        public JSONChannelTimestamps timestamps {get; set; }

        /// <summary>
        /// Connection Management Configuration
        /// </summary>
        [DataMember]
        public JSONChannelConnectionManagement connectionManagement {get; set; }

        /// <summary>
        /// Transmission Security Configuration
        /// </summary>
        [DataMember]
        public JSONChannelTransmissionSecurity transmissionSecurity {get; set; }

        /// <summary>
        /// Client Connection Configuration
        /// </summary>
        [DataMember]
        public JSONChannelClientConnection clientConnection {get; set; }
    }

    /// <summary>
    /// Channel Array structure as returned in a JSON object by MQSC DISPLAY CHANNEL
    /// </summary>
    [DataContract]
    public class JSONChannelArray : IComparer<JSONChannel>
    {
        /// <summary>
        /// Channel data 
        /// </summary>
        [DataMember]
        public JSONChannel [] channel { get; set; }

        /// <summary>
        /// Orders channels by name so an array of JSONChannel can be sorted or searched with this
        /// comparer. Returns a negative number when channelA sorts first, zero when the names
        /// compare equal and a positive number when channelB sorts first. Two channels with the
        /// same name compare equal, so a sort does not keep them in any particular order relative
        /// to each other.
        /// </summary>
        public int Compare (JSONChannel channelA, JSONChannel channelB)
        {
            // Both channels and channelA.name must be non-null, or this line throws a
            // NullReferenceException. A null channelB.name does not throw, because
            // string.CompareTo treats null as sorting before any string. The comparison uses the
            // current culture, so the order can change with the thread culture and is not a plain
            // ordinal byte order.
            return channelA.name.CompareTo(channelB.name);
        }

    }
}
