/*
 * Exception that carries a message code and up to two text inserts. Its DisplayMessage turns the
 * code into catalogue output through CommonServices. The constructors chain: each sets the code
 * first, then insert1, then insert2. Several error codes also print the usage text after their own
 * message.
 */
using IBM.WMQ;
using System;

namespace IBM.WMQ.Nmqi
{
  internal class WmqDotnetXAMonitorException : Exception
  {
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/xamonitor/WmqDotnetXAMonitorException.cs";

    // Identifies the type of exception
    internal uint exceptionType = 0;

    public int intValue = 0;
    public string insert1 = null;
    public string insert2 = null;
    public string insert3 = null;

    internal WmqDotnetXAMonitorException(uint type)
    {
      exceptionType = type;
    }

    internal WmqDotnetXAMonitorException(uint type, int valuehint)
      : this(type)
    {
      intValue = valuehint;
    }

    internal WmqDotnetXAMonitorException(uint type, string valuehint)
      : this(type)
    {
      insert1 = valuehint;
    }

    internal WmqDotnetXAMonitorException(uint type, string valuehint1, string valuehint2)
      : this(type, valuehint1)
    {
      insert2 = valuehint2;
    }

    public void DisplayMessage()
    {
      bool defaultMsg = false;

      CommonServices.SetValidInserts();

      switch (exceptionType)
      {
        // The usage code prints nothing itself; the usage text comes only from the defaultMsg step
        // at the end.
        case MQDotnetXAMonitorTools.xadmRC_USAGE:
          defaultMsg = true;
          break;
        case MQDotnetXAMonitorTools.xadmRC_MISSING_CMD_LINE_OPT:
          CommonServices.CommentInsert1 = insert1;
          CommonServices.DisplayMessage(null, exceptionType, 32u);
          defaultMsg = true;
          break;
        case MQDotnetXAMonitorTools.xadmMsg_MONITOR_STARTED:
          CommonServices.DisplayCopyright();
          CommonServices.DisplayMessage(null, exceptionType, 0xF0000002);
          break;
        case MQDotnetXAMonitorTools.xadmMsg_MONITOR_ENDED:
          CommonServices.DisplayCopyright();
          CommonServices.DisplayMessage(null, exceptionType, 0xF0000002);
          break;
        case MQDotnetXAMonitorTools.xadmRC_MONITOR_ALREADY_RUNNING:
          // insert1 holds the other instance's process id as a decimal string, built in
          // MQMonitor.CheckIfAlreadyRunning.
          CommonServices.ArithInsert1 = Convert.ToUInt32(insert1);
          CommonServices.DisplayMessage(null, exceptionType, 32u);
          break;
        // Only insert1 is shown here. The two-insert errors from ValidateInput therefore display
        // the key name but not "Empty String".
        case MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT:
          CommonServices.CommentInsert1 = insert1;
          CommonServices.DisplayMessage(null, exceptionType, 32u);
          defaultMsg = true;
          break;
        // This is the only case that passes insert2 to the message.
        case MQDotnetXAMonitorTools.xadmRC_INVALID_CMD_LINE_OPT:
          CommonServices.CommentInsert1 = insert1;
          CommonServices.CommentInsert2 = insert2;
          CommonServices.DisplayMessage(null, exceptionType, 32u);
          defaultMsg = true;
          break;
        case 0x8385:
          break;
      }
      // Codes that set defaultMsg print the usage text after their own message, so the user sees
      // both the specific error and the valid options.
      if (defaultMsg)
      {
        CommonServices.DisplayMessage(null, MQDotnetXAMonitorTools.xadmRC_USAGE, 32u);
      }
      return;
    }
  }
}
