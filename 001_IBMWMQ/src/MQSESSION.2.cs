namespace IBM.WMQ
{
    /// <summary>
    /// Static holder only; the private constructor stops instances, so callers reach the CCSID
    /// through getDefaultCCSID.
    /// </summary>
    internal sealed class MQSESSION
    {
        ///////////////////////////////////////////////////////////////////////////////
        //
        // Constants
        //
        ///////////////////////////////////////////////////////////////////////////////

        private const int CODESET_UCS = 1200;

        ///////////////////////////////////////////////////////////////////////////////
        //
        // Constructors
        //
        ///////////////////////////////////////////////////////////////////////////////

        private MQSESSION()
        {
        }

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
            // callers get no per-platform value.
            return CODESET_UCS;
        }
    }
}
