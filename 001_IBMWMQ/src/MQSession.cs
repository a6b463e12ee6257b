namespace IBM.WMQ
{
	/// <summary> The MQ IO Session to maintain per-thread state</summary>
	/// <seealso cref="MQQueueManager">
	///
	/// </seealso>
	/// <seealso cref="MQDistributionList">
	///
	/// </seealso>
	internal sealed class  MQSession
	{
		/// <summary> The CCSID corresponding to UCS</summary>
		private const int CODESET_UCS = 1200;

		/// <summary> Private constructor to ensure this class is never instantiated</summary>
		private MQSession():base()
		{
		} // MQSession

		internal static int getDefaultCCSID()
		{
			// Every caller gets the UCS code set 1200 as the default; no per-thread or environment
			// setting is consulted.
			return CODESET_UCS;
		}
	} // MQSession
}
