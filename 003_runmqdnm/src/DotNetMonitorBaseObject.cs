using System;
using System.Diagnostics;
using IBM.WMQ;

namespace runmqdnm
{
  /// <summary>
  /// Base of the monitor's classes: the process's application return code, the message ids that
  /// CommonServices shows, and tracing to System.Diagnostics.Trace (a listener in the config shows it).
  /// </summary>
  public class DotNetMonitorBaseObject
  {
    // Application return codes; Main subtracts 28672 to give the process exit code.
    public const uint rdmRC_INVALID_CMD_LINE = 28692;   // exit 20
    public const uint rdmRC_Q_MGR_UNAVAILABLE = 28712;  // exit 40: queue manager not available or connection lost
    public const uint rdmRC_Q_MGR_STOPPING = 28721;     // exit 49: queue manager quiescing or stopping
    public const uint rdmRC_UNEXPECTED = 28743;         // exit 71
    public const uint rdmRC_Q_MGR_NAME = 28744;         // exit 72
    public const uint rdmRC_Q_NAME = 28757;             // exit 85

    // Message ids
    public const uint rdmRC_USAGE = 0x8370;
    public const uint rdmRC_UNEXPECTED_CMD_LINE_OPT = 0x40008371;
    public const uint rdmRC_MISSING_CMD_LINE_OPT = 0x40008372;
    public const uint rdmRC_INVALID_CMD_LINE_OPT = 0x40008373;
    public const uint rdmRC_ASSEMBLY_NOT_FOUND = 0x40008374;
    public const uint rdmRC_Q_MGR_NAME_ERROR = 0x40008375;
    public const uint rdmRC_Q_MGR_NOT_AVAILABLE = 0x40008376;
    public const uint rdmRC_QUEUE_NAME_ERROR = 0x40008377;
    public const uint rdmRC_UNEXPECTED_ERROR = 0x40008378;
    public const uint rdmRC_UNEXPECTED_EXCEPTION = 0x40008379;
    public const uint rdmRC_NOT_ENOUGH_VALID_CLASSES = 0x40008380;
    public const uint rdmRC_TOO_MANY_VALID_CLASSES = 0x40008381;
    public const uint rdmRC_BAD_MESSAGE_SUCCESS = 0x10008382;
    public const uint rdmRC_BAD_MESSAGE_FAILURE = 0x40008383;

    // Trace ids of the traced methods (DotNetMonitorTran uses 2 and 16 literally)
    public const uint rdmTrSetThreadState = 1;
    public const uint rdmTrParseCmdLine = 3;
    public const uint rdmTrInitInstance = 4;
    public const uint rdmTrSetBackoutThreshold = 5;
    public const uint rdmTrSetDeadQueueName = 6;
    public const uint rdmTrSetBackoutQueueName = 7;
    public const uint rdmTrGetEnableQueue = 8;
    public const uint rdmTrGetDisableQueue = 9;
    public const uint rdmTrQueryQueueInputCount = 10;
    public const uint rdmTrMonitorQueue = 11;
    public const uint etDNM_PROCESSQ = 12;
    public const uint etDNM_PROCESSMSG = 13;
    public const uint etDNM_BADMSG = 15;
    public const uint rdmTrCreateMonitorThread = 17;

    /// <summary>Detail level of the state-change records</summary>
    public const uint TRACE_CLUSTER_DATA = 2;

    /// <summary>The process's return code, an application code or 0</summary>
    public static uint applicationRC = 0;

    public static void TrEntry(uint id) => Write(id, "Entry");

    public static void TrExit(uint id) => Write(id, "Exit");

    public static void TrExit(uint id, uint rc) => Write(id, "Exit rc=" + rc);

    public static void TrText(uint id, string text) => Write(id, text);

    public static void TrDetail(uint id, string text) => Write(id, text);

    public static void TrDetail(uint id, uint detail, string text) => Write(id, "[" + detail + "] " + text);

    public static void TrException(uint id, Exception e) => Write(id, "Exception " + e);

    private static void Write(uint id, string text)
    {
      Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + System.Threading.Thread.CurrentThread.ManagedThreadId + " " + id + " " + text, "runmqdnm");
    }

    /// <summary>Shows an exception that nothing expected on the console and in the error log</summary>
    public static void DisplayUnexpectedException(Exception e)
    {
      CommonServices.SetValidInserts();
      CommonServices.CommentInsert1 = e.ToString();
      CommonServices.DisplayMessage(null, rdmRC_UNEXPECTED_EXCEPTION, 32u);
      CommonServices.DisplayMessage(null, rdmRC_UNEXPECTED_EXCEPTION, 0xF0000010u);
    }
  }
}
