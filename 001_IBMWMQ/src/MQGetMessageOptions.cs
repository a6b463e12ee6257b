namespace IBM.WMQ
{
	/// <summary> Options of an MQQueue.Get</summary>
	public class MQGetMessageOptions
	{
		/// <summary>MQGMO_* options; no wait and no syncpoint by default</summary>
		public int Options = MQC.MQGMO_NO_WAIT;

		/// <summary>Milliseconds a get with MQGMO_WAIT waits, MQWI_UNLIMITED for no limit</summary>
		public int WaitInterval = 0;
	}
}
