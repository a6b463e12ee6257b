namespace IBM.WMQ
{
	/// <summary> The MQ IO Session to maintain per-thread state. Static holder only; the private
	/// constructor stops instances, so callers reach the CCSID through getDefaultCCSID.</summary>
	/// <seealso cref="MQQueueManager">
	///
	/// </seealso>
	/// <seealso cref="MQDistributionList">
	///
	/// </seealso>
	internal sealed class MQSession
	{
		///////////////////////////////////////////////////////////////////////////////
		//
		// Constants
		//
		///////////////////////////////////////////////////////////////////////////////

		/// <summary> The CCSID corresponding to UCS</summary>
		private const int CODESET_UCS = 1200;

		///////////////////////////////////////////////////////////////////////////////
		//
		// Constructors
		//
		///////////////////////////////////////////////////////////////////////////////

		/// <summary> Private constructor to ensure this class is never instantiated</summary>
		private MQSession()
		{
		} // MQSession

		///////////////////////////////////////////////////////////////////////////////
		//
		// Internal Methods
		//
		///////////////////////////////////////////////////////////////////////////////

		/// <summary>
		/// Return the default CCSID used by the runtime
		/// </summary>
		/// <returns>The runtime CCSID</returns>
		internal static int getDefaultCCSID()
		{
			// Always returns 1200, the UCS-2 codeset, whatever the machine's locale or code page;
			// no per-thread or environment setting is consulted.
			return CODESET_UCS;
		}
	} // MQSession
}
