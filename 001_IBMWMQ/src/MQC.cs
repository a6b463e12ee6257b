/*
 * Collects the MQI constants used by the library and the example program. They cover completion
 * and reason codes carried by MQException, the bit flags for opening, getting and putting,
 * attribute selectors for Inquire and Set, format names and field lengths. All members are
 * compile-time constants, and the class cannot be instantiated.
 */
namespace IBM.WMQ
{
	/// <summary> The MQI constants that the programs name, at their MQI values</summary>
	public sealed class MQC
	{
		/// <summary>
		/// A private constructor and only const members mean no instance is ever needed; code uses
		/// MQC.X directly.
		/// </summary>
		private MQC()
		{
		}

		// Connection properties
		public const string TRANSPORT_PROPERTY = "transport";
		public const string TRANSPORT_MQSERIES_MANAGED = "MQSeries Managed Client";

		// Completion codes
		public const int MQCC_FAILED = 2;

		// Reason codes
		public const int MQRC_NONE = 0;
		public const int MQRC_BACKED_OUT = 2003;
		/// <summary>
		/// MQConnection throws this when a read or write on the socket fails, and also on any later
		/// call after that failure.
		/// </summary>
		public const int MQRC_CONNECTION_BROKEN = 2009;
		public const int MQRC_GET_INHIBITED = 2016;
		public const int MQRC_NO_MSG_AVAILABLE = 2033;
		public const int MQRC_PUT_INHIBITED = 2051;
		public const int MQRC_Q_MGR_NAME_ERROR = 2058;
		/// <summary>
		/// Thrown when the TCP connect fails, and also by MQQueueManager when MQSERVER does not
		/// match CHANNEL/TCP/host(port).
		/// </summary>
		public const int MQRC_Q_MGR_NOT_AVAILABLE = 2059;
		public const int MQRC_UNKNOWN_OBJECT_NAME = 2085;
		public const int MQRC_FORMAT_ERROR = 2110;
		public const int MQRC_Q_MGR_QUIESCING = 2161;
		public const int MQRC_Q_MGR_STOPPING = 2162;
		public const int MQRC_CONNECTION_QUIESCING = 2202;
		public const int MQRC_INSTALLATION_MISMATCH = 2583;

		// Open options
		public const int MQOO_INPUT_AS_Q_DEF = 0x00000001;
		/// <summary>
		/// Open options are bit flags combined with |; for example, MQOO_INPUT_SHARED |
		/// MQOO_INQUIRE gives 0x22.
		/// </summary>
		public const int MQOO_INPUT_SHARED = 0x00000002;
		public const int MQOO_OUTPUT = 0x00000010;
		public const int MQOO_INQUIRE = 0x00000020;
		public const int MQOO_SET = 0x00000040;
		public const int MQOO_SAVE_ALL_CONTEXT = 0x00000080;
		public const int MQOO_PASS_IDENTITY_CONTEXT = 0x00000100;
		public const int MQOO_PASS_ALL_CONTEXT = 0x00000200;
		public const int MQOO_FAIL_IF_QUIESCING = 0x00002000;

		// Get message options
		public const int MQGMO_NO_WAIT = 0x00000000;
		/// <summary>
		/// Only this bit makes MQQueue.Get send WaitInterval; without it the request carries 0.
		/// </summary>
		public const int MQGMO_WAIT = 0x00000001;
		public const int MQGMO_SYNCPOINT = 0x00000002;
		public const int MQGMO_NO_SYNCPOINT = 0x00000004;
		public const int MQGMO_SYNCPOINT_IF_PERSISTENT = 0x00001000;
		public const int MQGMO_FAIL_IF_QUIESCING = 0x00002000;
		public const int MQGMO_CONVERT = 0x00004000;

		// Put message options
		public const int MQPMO_NONE = 0x00000000;
		public const int MQPMO_SYNCPOINT = 0x00000002;
		public const int MQPMO_DEFAULT_CONTEXT = 0x00000020;
		public const int MQPMO_PASS_IDENTITY_CONTEXT = 0x00000100;
		public const int MQPMO_PASS_ALL_CONTEXT = 0x00000200;

		// Wait interval
		public const int MQWI_UNLIMITED = -1;

		// Integer attribute selectors
		public const int MQIA_INHIBIT_PUT = 10;
		public const int MQIA_OPEN_INPUT_COUNT = 17;
		public const int MQIA_BACKOUT_THRESHOLD = 22;

		// Character attribute selectors
		public const int MQCA_DEAD_LETTER_Q_NAME = 2006;
		public const int MQCA_BACKOUT_REQ_Q_NAME = 2019;

		// Inhibit put values
		public const int MQQA_PUT_ALLOWED = 0;
		public const int MQQA_PUT_INHIBITED = 1;

		// Persistence
		public const int MQPER_PERSISTENT = 1;
		/// <summary>
		/// This is MQMessage's default Persistence, so a put that does not set it leaves the choice
		/// to the queue's definition.
		/// </summary>
		public const int MQPER_PERSISTENCE_AS_Q_DEF = 2;

		// Encoding and formats
		public const int MQENC_NATIVE = 0x00000222;
		/// <summary>
		/// Format names are exactly 8 characters, padded with blanks; MQFMT_NONE is all blanks.
		/// </summary>
		public const string MQFMT_NONE = "        ";
		public const string MQFMT_STRING = "MQSTR   ";
		public const string MQFMT_DEAD_LETTER_HEADER = "MQDEAD  ";

		// Dead-letter header
		public const int MQDLH_VERSION_1 = 1;
		public const int MQDLH_CURRENT_VERSION = 1;

		// Put application type
		public const int MQAT_WINDOWS_NT = 11;

		// Lengths
		public const int MQ_Q_NAME_LENGTH = 48;
		public const int MQ_Q_MGR_NAME_LENGTH = 48;
		public const int MQ_PUT_APPL_NAME_LENGTH = 28;
	}
}
