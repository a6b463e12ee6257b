namespace IBM.WMQ
{
	/// <summary> Options of an MQQueue.Put</summary>
	public class MQPutMessageOptions
	{
		/// <summary>MQPMO_* options</summary>
		public int Options = MQC.MQPMO_NONE;

		/// <summary>The queue whose saved context a put passes on</summary>
		public MQQueue ContextReference = null;
	}
}
