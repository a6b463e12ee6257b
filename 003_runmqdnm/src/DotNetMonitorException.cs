/*
 * Carries a message identifier together with one integer and up to three strings, and turns them
 * into displayed messages through the static insert slots of CommonServices. The constructors
 * record the identifier and the optional values. Callers may also set the public fields directly
 * before calling DisplayMessage. DisplayMessage loads the fields a given identifier needs into the
 * inserts and shows one or more messages.
 */
using System;

namespace runmqdnm
{
  internal class DotNetMonitorException : Exception
  {
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/DotNetMonitorException.cs" ;

    // Message identifiers handled by DisplayMessage
    private const uint rdmRC_USAGE = 0x00008370;
    private const uint rdmRC_UNEXPECTED_CMD_LINE_OPT = 0x40008371;
    private const uint rdmRC_MISSING_CMD_LINE_OPT = 0x40008372;
    private const uint rdmRC_INVALID_CMD_LINE_OPT = 0x40008373;
    private const uint rdmRC_BAD_MESSAGE_SUCCESS = 0x10008382;
    private const uint rdmRC_BAD_MESSAGE_FAILURE = 0x40008383;
    private const uint rdmRC_TOO_MANY_VALID_CLASSES = 0x40008381;
    private const uint rdmRC_NOT_ENOUGH_VALID_CLASSES = 0x40008380;

    // Define Field Names

    internal uint exceptionType;
    /// <summary>
    /// Read only by the bad-message and too-many-classes cases, which cast it to uint. A negative
    /// value therefore arrives as a large unsigned number.
    /// </summary>
    public int intValue = 0;
    /// <summary>
    /// The meaning of each string depends on the identifier. For the bad-message identifiers,
    /// strValue1 is DisplayMessage's first argument and strValue2 and strValue3 become comment
    /// inserts. For the other identifiers, strValue1 and strValue2 are the comment inserts.
    /// </summary>
    public string strValue1 = null;
    public string strValue2 = null;
    public string strValue3 = null;
    //-----------------------------------------------------------------------
    // Constructor
    //-----------------------------------------------------------------------

    internal DotNetMonitorException(uint type)
    {
      exceptionType = type;
    }

    internal DotNetMonitorException(uint type, int valuehint)
      : this(type)
    {
      intValue = valuehint;
    }

    internal DotNetMonitorException(uint type, string valuehint)
      : this(type)
    {
      strValue1 = valuehint;
    }

    /// <summary>
    /// Chains through the single-string constructor, so strValue1 is set before strValue2.
    /// </summary>
    internal DotNetMonitorException(uint type, string valuehint1, string valuehint2)
      : this(type, valuehint1)
    {
      strValue2 = valuehint2;
    }

    internal void DisplayMessage()
    {
      bool additionalMessage = false;
      // The inserts are class-level state in CommonServices shared by every caller. They are
      // prepared here before each case assigns the ones its message uses.
      IBM.WMQ.CommonServices.SetValidInserts();
      switch (this.exceptionType)
      {
        // A usage request shows only the usage text, which is added after the switch.
        case rdmRC_USAGE:
          additionalMessage = true;
          break;
        case rdmRC_UNEXPECTED_CMD_LINE_OPT:
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue1;
          IBM.WMQ.CommonServices.DisplayMessage(null, exceptionType, 0x00000020);
          additionalMessage = true;
          break;
        case rdmRC_MISSING_CMD_LINE_OPT:
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue1;
          IBM.WMQ.CommonServices.DisplayMessage(null, exceptionType, 0x00000020);
          additionalMessage = true;
          break;
        case rdmRC_INVALID_CMD_LINE_OPT:
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue1;
          IBM.WMQ.CommonServices.CommentInsert2 = this.strValue2;
          IBM.WMQ.CommonServices.DisplayMessage(null, exceptionType, 0x00000020);
          additionalMessage = true;
          break;
        case rdmRC_BAD_MESSAGE_SUCCESS:
          IBM.WMQ.CommonServices.ArithInsert1 = (uint)this.intValue;
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue2;
          IBM.WMQ.CommonServices.CommentInsert2 = this.strValue3;
          IBM.WMQ.CommonServices.DisplayMessage(this.strValue1, this.exceptionType, 0x00000020);
          // The same message is shown a second time with a different flag value, exactly as in the
          // failure case below.
          IBM.WMQ.CommonServices.DisplayMessage(this.strValue1, this.exceptionType, 0xF0000010);
          break;
        case rdmRC_BAD_MESSAGE_FAILURE:
          IBM.WMQ.CommonServices.ArithInsert1 = (uint)this.intValue;
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue2;
          IBM.WMQ.CommonServices.CommentInsert2 = this.strValue3;
          IBM.WMQ.CommonServices.DisplayMessage(this.strValue1, this.exceptionType, 0x00000020);
          IBM.WMQ.CommonServices.DisplayMessage(this.strValue1, this.exceptionType, 0xF0000010);
          break;
        case rdmRC_TOO_MANY_VALID_CLASSES:
          IBM.WMQ.CommonServices.ArithInsert1 = (uint)this.intValue;
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue1;
          IBM.WMQ.CommonServices.DisplayMessage(null, this.exceptionType, 0x00000020);
          break;
        case rdmRC_NOT_ENOUGH_VALID_CLASSES:
          IBM.WMQ.CommonServices.CommentInsert1 = this.strValue1;
          IBM.WMQ.CommonServices.DisplayMessage(null, this.exceptionType, 0x00000020);
          break;
        // An identifier that matches no case shows nothing at all, not even the usage text.
        default:
          break;
      }
      // The command-line option cases fall through to here so the option error is followed by
      // the usage text.
      if (additionalMessage)
      {
        IBM.WMQ.CommonServices.DisplayMessage(null, DotNetMonitorException.rdmRC_USAGE, 0x00000020);
      }
    }
  }
}
