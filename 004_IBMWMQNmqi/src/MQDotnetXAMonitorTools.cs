/*
 * Holds the message and reason codes shared by the monitor and its exception class, plus a helper
 * that prints a catalogue message for a code through CommonServices.
 */
using IBM.WMQ;

namespace IBM.WMQ.Nmqi
{
  internal class MQDotnetXAMonitorTools
  {
    #region TraceableExceptions
    /// <summary>
    /// These values are the case labels in WmqDotnetXAMonitorException.DisplayMessage, so they must
    /// stay distinct.
    /// </summary>
    public const uint xadmRC_USAGE = 0x8384;
    public const uint xadmMsg_MONITOR_STARTED = 0x8386;
    public const uint xadmMsg_MONITOR_ENDED = 0x8387;
    public const uint xadmRC_MONITOR_ALREADY_RUNNING = 0x10008388;
    public const uint xadmRC_MISSING_CMD_LINE_OPT = 0x40008372;
    public const uint xadmRC_UNEXPECTED_CMD_LINE_OPT = 0x40008371;
    public const uint xadmRC_INVALID_CMD_LINE_OPT = 0x40008373;
    #endregion TraceableExceptions

    public static void DisplayMessage(uint type, string insert1)
    {
      CommonServices.DisplayMessage(null, type, 32u);
    }
  }
}
