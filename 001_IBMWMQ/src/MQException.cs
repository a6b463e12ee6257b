using System;

namespace IBM.WMQ
{
	/// <summary> An MQI call that did not complete: its completion and reason codes</summary>
	public class MQException : Exception
	{
		/// <summary>MQCC_FAILED</summary>
		public int CompletionCode;

		/// <summary>The MQRC_* reason code</summary>
		public int ReasonCode;

		public MQException(int completionCode, int reasonCode)
			: base("MQ call failed: completion code " + completionCode + ", reason " + reasonCode)
		{
			CompletionCode = completionCode;
			ReasonCode = reasonCode;
		}

		/// <summary>The reason code, as ReasonCode</summary>
		public int Reason
		{
			get { return ReasonCode; }
		}
	}
}
