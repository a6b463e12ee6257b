using System;
using System.Diagnostics;
using System.EnterpriseServices;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using IBM.WMQ;
using IBM.WMQMonitor;
#pragma warning disable CS8600, CS8602

namespace runmqdnm
{
  /// <summary>
  /// Implements a single monitor thread handling transactional access to the queue manager instance.
  /// </summary>
  [Guid("552B3313-F5DD-11D8-8EEC-000255194318")]
  public class DotNetMonitorTran : DotNetMonitorBaseObject, IDotNetMonitor
  {
    // Source file version identifier
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/DotNetMonitorTran.cs";

    // Define our constants
    private const int AMQ_DTC_TIMEOUT = 30000;

    // Define our instance data
    private DotNetMonitorApp appInstance;
    private Type classRef;
    private string? qmName;
    private string? queueName;
    private int timeout;
    private int loopTimeout;
    private int loopCount;
    private string? param;
    private int threadID;
    private int backoutThreshold;
    private string? backoutQueueName;
    private string? deadQueueName;
    private int gmoOptions = MQC.MQGMO_SYNCPOINT;
    private int pmoOptions = MQC.MQPMO_PASS_ALL_CONTEXT;
    private bool triggered;
    private System.Threading.ManualResetEvent? completeEvent;

    /// <summary>
    /// Gets or sets the AppInstance property
    /// </summary>
    public DotNetMonitorApp AppInstance
    {
      get { return appInstance; }
      set { appInstance = value; }
    }

    /// <summary>
    /// Gets or sets the ThreadID property
    /// </summary>
    public int ThreadID
    {
      get { return threadID; }
      set { threadID = value; }
    }

    /// <summary>
    /// Gets or sets the ClassRef property
    /// </summary>
    public Type ClassRef
    {
      get { return classRef; }
      set { classRef = value; }
    }

    /// <summary>
    /// Gets or sets the Parameter value to be passed to the called extension
    /// </summary>
    public string? Param
    {
      get { return param; }
      set { param = value; }
    }

    /// <summary>
    /// Gets or sets the CompleteEvent property.
    /// The monitor thread will signal this event when it finishes.
    /// </summary>
    public ManualResetEvent? CompleteEvent
    {
      get { return completeEvent; }
      set { completeEvent = value; }
    }

    /// <summary>
    /// Gets or sets the Queue Manager name
    /// </summary>
    public string? QMgrName
    {
      get { return qmName; }
      set { qmName = value; }
    }

    /// <summary>
    /// Gets or sets the Queue name
    /// </summary>
    public string? QueueName
    {
      get { return queueName; }
      set { queueName = value; }
    }

    /// <summary>
    /// Gets or sets the Timeout.
    /// </summary>
    public int Timeout
    {
      get { return timeout; }
      set { timeout = value; }
    }

    /// <summary>
    /// Gets or sets the LoopTimeout.
    /// </summary>
    public int LoopTimeout
    {
      get { return loopTimeout; }
      set { loopTimeout = value; }
    }

    /// <summary>
    /// Gets or sets the loopCount.
    /// </summary>
    public int LoopCount
    {
      get { return loopCount; }
      set { loopCount = value; }
    }

    /// <summary>
    /// Gets or sets the triggered flag
    /// </summary>
    public bool Triggered
    {
      get { return triggered; }
      set { triggered = value; }
    }

    /// <summary>
    /// Gets or sets the backoutThreshold
    /// </summary>
    public int BackoutThreshold
    {
      get { return backoutThreshold; }
      set { backoutThreshold = value; }
    }

    /// <summary>
    /// Gets or sets the backoutQueueName
    /// </summary>
    public string? BackoutQueueName
    {
      get { return backoutQueueName; }
      set { backoutQueueName = value; }
    }

    /// <summary>
    /// Gets or sets the deadQueueName
    /// </summary>
    public string? DeadQueueName
    {
      get { return deadQueueName; }
      set { deadQueueName = value; }
    }

    /// <summary>
    /// Gets or sets the GMO options to be used when doing the get.
    /// </summary>
    public int GMOOptions
    {
      get { return gmoOptions; }
      set { gmoOptions = value; }
    }

    /// <summary>
    /// Gets or sets the PMO options to be used when boing the put.
    /// </summary>
    public int PMOOptions
    {
      get { return pmoOptions; }
      set { pmoOptions = value; }
    }

    /// <summary>
    /// Monitors a single queue on a queue manager instance.  Each message is processed within
    /// its own transactional component until no more messages are available.
    /// At the end of the processing we indicate that we are ended.
    /// </summary>
    public void ProcessQueue()
    {
      // This stays zero unless an exception ends the loop. The finally block uses it to pick
      // INACTIVE (normal drain) or ENDED.
      uint rc = 0; // return code

      bool looping = true;

      // Get ourselves active
      AppInstance.SetThreadState(threadID, DotNetMonitorApp.state.ACTIVE);

      // Trace our entry
      TrEntry(etDNM_PROCESSQ);

      try
      {
        // Initialise our loop count.
        loopCount = 0;

        // Loop until no matching message is found
        while (looping)
        {
          try
          {
            // Create an inner instance object.  We need to do this because of the 
            // "Required" attributes of the ServicedComponent object are not handled
            // correctly under VB, when running this assembly within a serviced domain.
            // By putting the transaction within this inner object, it can be treated
            // as an object that was created by .NET itself.
            InternalDotNetMonitorTran internalDotNetMonitorTran = new InternalDotNetMonitorTran();
            internalDotNetMonitorTran.Parent = this;
            internalDotNetMonitorTran.ProcessMessage();
          }
          catch (COMException comex)
          {
            // An aborted COM+ transaction only means this message's work was rolled back. The
            // message stays on the queue, so the loop goes round and gets it again.
            if (comex.ErrorCode == unchecked((int)0x8004E002))
            {
              // The transaction has been aborted - carry on regardless
            }
            else
            {
              // Whatever the error was, rethrow it
              throw;
            }
          }
          catch (DotNetMonitorException ex)
          {
            // Display a suitable message
            ex.intValue = backoutThreshold;
            // Inserts for the displayed message. The backout threshold goes in the numeric insert,
            // and the names go in the string inserts.
            ex.strValue1 = QMgrName;
            ex.strValue2 = queueName;
            ex.DisplayMessage();

            // A bad message that was successfully moved aside lets us carry on,
            // any other monitor exception is severe and ends the monitor.
            if (ex.exceptionType == rdmRC_BAD_MESSAGE_SUCCESS)
            {
              // Just fall through and allow us to flow round the loop
            }
            else
            {
              // rethrow the expcetion.
              throw;
            }

          }
          catch (MQException mqex)
          {
            switch (mqex.ReasonCode)
            {
              case MQC.MQRC_NO_MSG_AVAILABLE:

                // We have processed the last message on the queue so end
                looping = false;

                break;

              case MQC.MQRC_FORMAT_ERROR:

                // A format error with a threshold of zero cannot be diverted. The message would
                // never reach the threshold and would be retried forever. With a threshold, the
                // loop continues and the backout count rises on each rollback until the message is
                // moved aside.
                if (backoutThreshold == 0)
                {
                  // Without a backout threshold the message cannot be moved aside,
                  // so we must terminate.
                  throw;
                }

                break;

              default:

                // Any other MQ failure terminates the whole monitor
                throw;
            }
          }

          // So long as looping is set then carry on
          if (looping)
          {
            // Set our state to looping
            AppInstance.SetThreadState(threadID, DotNetMonitorApp.state.LOOPING);
            // LoopCount stays zero only for the first get. ProcessMessage uses that to cap the
            // first wait at LoopTimeout.
            loopCount++;
          }
        } // While
      }
      catch (COMException comex)
      {
        // Set the correct application RC
        applicationRC = rdmRC_UNEXPECTED;

        // MQ doesn't thrown COMExceptions so don't expect this, likely to be a COM+ failure,
        // set the necessary RC.
        rc = (uint)comex.ErrorCode;

        // Report the error
        CommonServices.SetValidInserts();
        CommonServices.ArithInsert1 = (uint)comex.ErrorCode;
        CommonServices.DisplayMessage(this.QMgrName, rdmRC_UNEXPECTED_ERROR, 32);
        // Each report is displayed twice, with different destination flags. The error code is
        // carried in ArithInsert1, so SetValidInserts must come first.
        CommonServices.DisplayMessage(this.QMgrName, rdmRC_UNEXPECTED_ERROR, 0xF0000010);

        TrException(etDNM_PROCESSQ, comex);
      }
      catch (DotNetMonitorException dnmex)
      {
        // Set the correct application RC
        applicationRC = rdmRC_UNEXPECTED;

        // Retrieve the return code from the DotNetMonitorException
        rc = dnmex.exceptionType;
      }
      catch (MQException mqex)
      {
        // Select the correct application RC to return
        switch (mqex.ReasonCode)
        {
          case MQC.MQRC_CONNECTION_BROKEN:
            applicationRC = rdmRC_Q_MGR_UNAVAILABLE;
            break;
          case MQC.MQRC_Q_MGR_QUIESCING:
          case MQC.MQRC_Q_MGR_STOPPING:
            applicationRC = rdmRC_Q_MGR_STOPPING;
            break;
          // A get-inhibited queue keeps its application code, so nothing extra is reported. The
          // reason code is still stored in rc, so the thread ends as ENDED.
          case MQC.MQRC_GET_INHIBITED:
            break;
          default:
            applicationRC = rdmRC_UNEXPECTED;

            // Report the error
            CommonServices.SetValidInserts();
            CommonServices.ArithInsert1 = (uint)mqex.ReasonCode;
            CommonServices.DisplayMessage(this.QMgrName, rdmRC_UNEXPECTED_ERROR, 32);
            CommonServices.DisplayMessage(this.QMgrName, rdmRC_UNEXPECTED_ERROR, 0xF0000010);

            break;
        }

        // The MQ reason code becomes the thread's return code for every case above. Any nonzero
        // value marks the thread ENDED.
        rc = (uint)mqex.ReasonCode;
      }
      catch (Exception ex)
      {
        // Set the correct application RC
        applicationRC = rdmRC_UNEXPECTED;

        // Flag an unexpected exception
        rc = rdmRC_UNEXPECTED_EXCEPTION;

        // Inform the user of the problem
        DisplayUnexpectedException(ex);

        // Enter the exception into the trace
        TrException(etDNM_PROCESSQ, ex);
      }
      finally
      {
        // A zero return code is an exit with success, else set the state to ended.
        if (rc == 0)
        {
          // The CompleteEvent is set after the state change. Whoever waits on it then always sees
          // the final INACTIVE or ENDED state.
          AppInstance.SetThreadState(threadID, DotNetMonitorApp.state.INACTIVE);
        }
        else
        {
          AppInstance.SetThreadState(threadID, DotNetMonitorApp.state.ENDED);
        }

        // Trace our exit
        TrExit(etDNM_PROCESSQ, rc);

        // Signal the monitor that we've finished
        CompleteEvent.Set();
      }
    }

    /// <summary>
    /// Runs within a service domain, dictated by the attributes it has.  Once instantiated,
    /// it will not be deactivated until all sub objects have been cleaned up, including this one.
    /// </summary>
    [Transaction(TransactionOption.Required)]
    [Guid("552B3314-F5DD-11D8-8EEC-000255194318")]
    public class InternalDotNetMonitorTran : ServicedComponent
    {
      // Source file version identifier
      private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/DotNetMonitorTran.cs";

      // Define trace identifiers
      protected const uint oxtRDMPROCESSMESSAGETRAN = 14;

      // Defineations
      protected const uint rdmRC_BAD_MESSAGE_FAILURE = 0x40008383;
      /// <summary>
      /// Thrown from ProcessMessage's finally block when a message was moved aside. ProcessQueue
      /// treats it as "carry on", not as a failure.
      /// </summary>
      protected const uint rdmRC_BAD_MESSAGE_SUCCESS = 0x10008382;

      // Define our instance data

      private DotNetMonitorTran? parent;
      private MQQueue? inputQueue;
        
      public DotNetMonitorTran? Parent
      {
        get { return parent; }
        set { parent = value; }
      }

      public MQQueue? InputQueue
      {
        get { return inputQueue; }
        set { inputQueue = value; }
      }

      #region Overridden serviced component methods

      /// <summary>
      /// A serviced component calls this method immediately after a client
      /// calls the Activate method of the object's context
      /// </summary>
      protected override void Activate()
      {
        base.Activate();
        TrDetail(2, "InternalDotNetMonitorTran object activated");
      }

      /// <summary>
      /// Caled when the client releases its last reference to the object
      /// </summary>
      protected override void Deactivate()
      {
        base.Deactivate();
        TrDetail(2, "InternalDotNetMonitorTran deactivated");
      }
      #endregion Overridden serviced component methods

      // -- Public methods -------------------------------------------------------------------

      private int ProcessBadMessage(MQQueueManager qm, MQMessage message, bool bUnderSyncpoint, bool tryBackoutQueue, int badReason)
      {
        int openOptions = MQC.MQOO_OUTPUT;
        MQQueue? backoutQueue = null;
        MQQueue? deadQueue = null;
        // The indicator is 0 when nothing was written, 1 when the message went to the backout
        // queue, and 2 when it went to the dead-letter queue. The caller relies on exactly these
        // values.
        int putQueueIndicator = 0; // Nothing is written yet.

        TrEntry(16);

        try
        {
          MQPutMessageOptions pmo = new MQPutMessageOptions();
          pmo.Options = parent.PMOOptions;

          // If we want to put under syncpoint add the correct flag
          if (bUnderSyncpoint)
          {
            pmo.Options |= MQC.MQPMO_SYNCPOINT;
          }

          // The input queue is passed as the context source. Context can only be passed if the
          // input queue was opened with save-all-context, which ProcessMessage() does when the PMO
          // options ask for it.
          pmo.ContextReference = inputQueue;

          // MQPMO_PASS_IDENTITY_CONTEXT or MQPMO_PASS_ALL_CONTEXT have been
          // specified, therefore set up the matching open options
          if ((parent.PMOOptions & MQC.MQPMO_PASS_IDENTITY_CONTEXT) != 0)
          {
            // The open options must match the pass-context put options, or the put is rejected.
            // Identity context is checked first, so if both flags are set, only identity context
            // is opened for.
            openOptions |= MQC.MQOO_PASS_IDENTITY_CONTEXT;
          }
          else if ((parent.PMOOptions & MQC.MQPMO_PASS_ALL_CONTEXT) != 0)
          {
            openOptions |= MQC.MQOO_PASS_ALL_CONTEXT;
          }
          else
          {
            // Neither MQPMO_PASS_IDENTITY_CONTEXT or MQPMO_PASS_ALL_CONTEXT
            // have been specified, clear the ContextReference
            pmo.ContextReference = null;
          }

          // Note when the backout queue is the dead queue
          if (tryBackoutQueue && parent.BackoutQueueName != null && parent.DeadQueueName != null && parent.BackoutQueueName.Equals(parent.DeadQueueName))
          {
            TrText(16, "Specified backout queue is dead queue '" + parent.BackoutQueueName + "'");
          }

          if (tryBackoutQueue && putQueueIndicator == 0 && parent.BackoutQueueName != null)
          {
            try
            {
              // Access the backout queue and write an unmodified copy of the message to it.
              backoutQueue = qm.AccessQueue(parent.BackoutQueueName, openOptions);
              backoutQueue.Put(message, pmo);

              // Successfully put message to Backout Queue indicator
              putQueueIndicator = 1;
            }
            catch (MQException mqex)
            {
              // After a broken connection or a stopping queue manager, Close would fail again and
              // hide the original outcome. Clearing the handle skips it in the finally block.
              if (mqex.ReasonCode == MQC.MQRC_CONNECTION_BROKEN ||
                  mqex.ReasonCode == MQC.MQRC_Q_MGR_STOPPING)
              {
                // The connection is gone, so don't try to close the queue
                backoutQueue = null;
              }

              // Failures here are only traced so that the dead-letter queue can still be tried. A
              // failed backout put leaves the indicator at 0.
              TrException(16, mqex);
            }
            catch (Exception ex)
            {
              TrException(16, ex);
            }
          }

          // This also runs when tryBackoutQueue is false, or when no backout queue is named.
          if (putQueueIndicator == 0 && parent.DeadQueueName != null)
          {
            try
            {
              // Backout queue failed or undefined so write a dead letter header containing 
              // the reason code for invoking the Backout queue.
              byte[] data = new byte[message.DataLength];
              MQMessage newMessage = new MQMessage();

              deadQueue = qm.AccessQueue(parent.DeadQueueName, openOptions);

              // The body is read before the header is written because it is appended after the
              // header.
              message.ReadFully(ref data);

              newMessage.CharacterSet = qm.CharacterSet;
              newMessage.Format = MQC.MQFMT_DEAD_LETTER_HEADER;

              // Now construct an MQDLH structure.
              newMessage.WriteString("DLH ");                                                                // Structure identifier.
              // The header fields are written in the fixed MQDLH version 1 order. The queue and
              // queue manager names are padded to their full field lengths, so every later field
              // sits at its expected offset.
              newMessage.WriteInt4(MQC.MQDLH_VERSION_1);                                                     // Structure version.
              newMessage.WriteInt4(badReason);                                                               // Reason for getting the message in the dead queue.
              newMessage.WriteString(parent.QueueName.PadRight(MQC.MQ_Q_NAME_LENGTH));                       // Queue name.
              newMessage.WriteString(parent.QMgrName.PadRight(MQC.MQ_Q_MGR_NAME_LENGTH));                    // Queue manager name.
              newMessage.WriteInt4(message.Encoding);                                                        // Encoding For the original message.
              newMessage.WriteInt4(message.CharacterSet);                                                    // Character set for the original message.
              newMessage.WriteString(message.Format);                                                        // Format name from the original message.
              newMessage.WriteInt4(MQC.MQAT_WINDOWS_NT);                                                     // PutApplType
              // PutApplName is a fixed-length field. A long path keeps its last characters, which
              // hold the executable name, rather than its first.
              if (parent.AppInstance.RunmqdnmLocation.Length < MQC.MQ_PUT_APPL_NAME_LENGTH)
              {
                newMessage.WriteString(parent.AppInstance.RunmqdnmLocation.PadRight(MQC.MQ_PUT_APPL_NAME_LENGTH));               // PutApplName
              }
              else
              {
                newMessage.WriteString(parent.AppInstance.RunmqdnmLocation.Substring(parent.AppInstance.RunmqdnmLocation.Length - MQC.MQ_PUT_APPL_NAME_LENGTH));               // PutApplName
              }
              DateTime dt = DateTime.UtcNow;
              // PutDate is YYYYMMDD in UTC. The year is written as is, so it relies on a
              // four-digit year.
              newMessage.WriteString(dt.Year.ToString());                                                    // PutDate
              newMessage.WriteString(dt.Month.ToString().PadLeft(2, '0'));                                   // " "
              newMessage.WriteString(dt.Day.ToString().PadLeft(2, '0'));                                     // " "
              newMessage.WriteString(dt.Hour.ToString().PadLeft(2, '0'));                                    // PutTime
              newMessage.WriteString(dt.Minute.ToString().PadLeft(2, '0'));                                  // " "
              newMessage.WriteString(dt.Second.ToString().PadLeft(2, '0'));                                  // " "
              // PutTime ends in hundredths of a second. For example, 457 ms gives the digits 4 and
              // 5, producing HHMMSS45.
              int n100 = dt.Millisecond % 1000 / 100;                                                        // " "
              int n10 = dt.Millisecond % 100 / 10;                                                           // " "
              newMessage.WriteString(n100.ToString().PadLeft(1, '0'));                                       // " "
              newMessage.WriteString(n10.ToString().PadLeft(1, '0'));                                        // " "
              newMessage.Write(data);

              // Under syncpoint this put commits or rolls back together with the get that removed
              // the original message.
              deadQueue.Put(newMessage, pmo);

              // Successfully put message to Dead Letter Queue indicator:
              putQueueIndicator = 2;
            }
            catch (MQException mqex)
            {
              if (mqex.ReasonCode == MQC.MQRC_CONNECTION_BROKEN ||
                  mqex.ReasonCode == MQC.MQRC_Q_MGR_STOPPING)
              {
                // The connection is gone, so don't try to close the queue
                deadQueue = null;
              }

              TrException(16, mqex);
            }
            catch (Exception ex)
            {
              TrException(16, ex);
            }
          }
        }
        finally  // Deal with exceptions raised within the try block - pass them on
        {
          // close the queues if possible...
          if (backoutQueue != null)
          {
            backoutQueue.Close();
          }

          if (deadQueue != null)
          {
            deadQueue.Close();
          }
          TrExit(16);
        }
        return putQueueIndicator;
      }

      //
      // Name:        WasItUnderSyncpoint
      //
      // Description: For a given gmo, look at the gmo that this message will be fetched under, and determine
      //				whether or not it will be handled under syncpoint.
      //
      //              The logic is:-
      //              If SYNCPOINT is specified, then uow is true
      //              If NO_SYNCPOINT is specified, then uow is false
      //              If SYNCPOINT_IF_PERSISTENT, then uow is true IIF msg.persistent is true
      //              Otherwise uow is false
      //
      private bool WasItUnderSyncpoint(MQMessage message, MQGetMessageOptions gmo)
      {
        bool uow = false;

        // A null message or null options count as not under syncpoint. An options value with none
        // of the three flags also gives false.
        if (message != null && gmo != null)
        {
          //
          // Is this message under syncpoint ?
          //
          if ((gmo.Options & MQC.MQGMO_SYNCPOINT) != 0)
          {
            uow = true;
          }
          else if ((gmo.Options & MQC.MQGMO_NO_SYNCPOINT) != 0)
          {
            uow = false;
          }
          else if ((gmo.Options & MQC.MQGMO_SYNCPOINT_IF_PERSISTENT) != 0)
          {
            if (message.Persistence == MQC.MQPER_PERSISTENT)
            {
              uow = true;
            }
            else
            {
              uow = false;
            }
          }
        }
        return uow;
      }

      // ---------------------------------------------------------------------------*
      // PROCEDURE:   ProcessMessage
      //
      // DESCRIPTION: This procedure handles getting messages from the specified
      //              queue and is wrapped in a ServicedComponent attibute of 
      //              Required.  This means that it will always run within a
      //              transaction and any inner ServicedComponent objects that
      //              are called from also within a transaction will be enlisted
      //              in that transaction.
      // ---------------------------------------------------------------------------*
      public void ProcessMessage(MQQueueManager qm, MQQueue queue)
      {
        // Trace our entry
        TrEntry(oxtRDMPROCESSMESSAGETRAN);

        // Declare objects that we will need which
        // are also trackable in the finally block
        MQMessage? message = null;
        MQGetMessageOptions? gmo = null;

        // 0 means that no message has been written yet. Variable value updated at every exit
        int putQueueIndicator = 0;

        // Get a message
        try
        {
          // Instantiate an MQMessage object to allow us to get a message
          message = new MQMessage();

          // Instantiate an MQGetMessageOptions object to allow us to configure the fetch
          gmo = new MQGetMessageOptions();

          // Zero means no wait, so MQGMO_WAIT is added only for a nonzero interval. A value of -1
          // asks to wait without limit.
          gmo.WaitInterval = parent.Timeout;   // Period we're prepared to wait

          if (gmo.WaitInterval == 0)
          {
            gmo.Options = parent.GMOOptions; // So no change from RDM
          }
          else
          {
            gmo.Options = parent.GMOOptions | MQC.MQGMO_WAIT; // Obey timeout
          }

          // Trace out the current transaction pointer
          TrText(oxtRDMPROCESSMESSAGETRAN, "TransactionId='" + ContextUtil.TransactionId + "' DeactivateOnReturn=" + ContextUtil.DeactivateOnReturn);

          // Set ContextUtil.MyTransactionVote to TransactionVote.Abort.
          // According to .NET documentation 
          // -  settings stored in ContextUtil.MyTransactionVote are automatically used when the serviced 
          // object calls ContextUtil.SetComplete or ContextUtil.SetAbort.
          // -  The transaction outcome defaults to aborted.
          ContextUtil.MyTransactionVote = TransactionVote.Abort;

          // On the first pass limit the wait to the loop timeout
          if (parent.LoopCount == 0)
          {
            // This caps the wait that the next get will use. The gmo above already holds the old
            // Timeout. The cap also stays in parent.Timeout for the rest of the run.
            if (parent.Timeout == MQC.MQWI_UNLIMITED || parent.Timeout > parent.LoopTimeout)
            {
              parent.Timeout = parent.LoopTimeout;
            }

            // Set an indicator that we are reading from the queue - useful when debugging
            parent.AppInstance.SetThreadState(parent.ThreadID, DotNetMonitorApp.state.GETTING);
          }

          queue.Get(message, gmo);

          // Set an indicator that we are processing our own code - useful when debugging
          parent.AppInstance.SetThreadState(parent.ThreadID, DotNetMonitorApp.state.PROCESSING);

          // A threshold of 0 turns off diverting messages, so every message goes to the handler
          // however often it was backed out.
          if (parent.BackoutThreshold != 0 && message.BackoutCount >= parent.BackoutThreshold)
          {
            bool bUnderSyncPoint = WasItUnderSyncpoint(message, gmo);

            // The message is committed away only if the move succeeded. Otherwise the exception
            // below aborts, and the message returns to the input queue.
            putQueueIndicator = ProcessBadMessage(qm, message, bUnderSyncPoint, true, MQC.MQRC_BACKED_OUT);

            // Now determine whether this message was successfully put/written to a queue
            // If not then we throw a monitor exception - this triggers a monitor rollback if
            // syncpointed processing is in effect.
            if (putQueueIndicator == 0)
            {
              throw new DotNetMonitorException(rdmRC_BAD_MESSAGE_FAILURE);
            }
          }
          else
          {

            // InvokeMember is used to instantiate an instance of the tigger extension
            IMQObjectTrigger mot = (IMQObjectTrigger)parent.ClassRef.InvokeMember(null,
                                      BindingFlags.CreateInstance |
                                      BindingFlags.Instance |
                                      BindingFlags.Public |
                                      BindingFlags.NonPublic |
                                      BindingFlags.DeclaredOnly,
                                      null,
                                      null,
                                      null);

            // Set an indicator that we are executing user code - useful when debugging
            parent.AppInstance.SetThreadState(parent.ThreadID, DotNetMonitorApp.state.EXECUTING);

            // Call the user code
            mot.Execute(qm, queue, message, parent.Param);

            // Set an indicator that we are processing our own code - useful when debugging
            parent.AppInstance.SetThreadState(parent.ThreadID, DotNetMonitorApp.state.PROCESSING);
          }

          // If we have arrrived here, then its safe to vote for a commit
          ContextUtil.SetComplete();
        }
        catch (Exception ex)
        {
          // Before we do anything with this exception we should
          // check to see if we are still in the extension code.  If so
          // then the extension code end unexpectedly and must be
          // indicated as such, otherwise this is just an MQ failing.
          DotNetMonitorApp.state ourState = parent.AppInstance.GetThreadState(parent.ThreadID);

          if (ourState == DotNetMonitorApp.state.EXECUTING)
          {
            TrText(oxtRDMPROCESSMESSAGETRAN, "Exception thrown whilst executing '" + ex.Message + "'");
          }

          // Vote to abort the transaction
          if (ContextUtil.IsInTransaction)
          {
            ContextUtil.SetAbort();
          }

          // Rethrow the exception
          throw;
        }
        finally
        {
          // Display the transaction outcome.
          TrText(oxtRDMPROCESSMESSAGETRAN, "TransactionVote: " + ContextUtil.MyTransactionVote.ToString());

          // Trace our exit
          TrExit(oxtRDMPROCESSMESSAGETRAN);

          if (putQueueIndicator > 0)
          {
            // Thrown after the commit vote so that the caller displays which queue received the
            // message. Because it is thrown from finally, it replaces any exception already in
            // flight.
            DotNetMonitorException ex = new DotNetMonitorException(rdmRC_BAD_MESSAGE_SUCCESS);

            // Need to determine which queue we wrote to
            switch (putQueueIndicator)
            {
              // Backout queue
              case 1:
                ex.strValue3 = parent.BackoutQueueName;
                break;
              // Dead letter queue
              case 2:
                ex.strValue3 = parent.DeadQueueName;
                break;
            }

            throw ex;
          }
        }
      } // ProcessMessage

      //
      // Name:        ProcessMessage
      //
      // Description: This procedure connects to the queue manager, opens the
      //              specified queue and processes a message from it within
      //              this serviced transactional component.
      //
      public void ProcessMessage()
      {
        // Declare objects that we will need which
        // are also trackable in the finally block
        MQQueueManager? qm = null;
        MQQueue? queue = null;

        try
        {
          // Options passing through
          int oo = MQC.MQOO_INPUT_SHARED | MQC.MQOO_INQUIRE | MQC.MQOO_FAIL_IF_QUIESCING;

          // Connect to the queue manager
          qm = new MQQueueManager(parent.QMgrName);

          // Open the queue
          if ((parent.PMOOptions & MQC.MQPMO_PASS_ALL_CONTEXT) != 0 ||
              (parent.PMOOptions & MQC.MQPMO_PASS_IDENTITY_CONTEXT) != 0)
          {
            // Context is to be passed on, so save the context of the message we get
            oo |= MQC.MQOO_SAVE_ALL_CONTEXT;
          }

          queue = qm.AccessQueue(parent.QueueName, oo);

          // Store the queue for use in the transactional part
          InputQueue = queue;

          ProcessMessage(qm, queue);
        }
        catch (MQException mqex)
        {
          switch (mqex.ReasonCode)
          {
            case MQC.MQRC_CONNECTION_BROKEN:
            case MQC.MQRC_Q_MGR_STOPPING:
              // The connection is already gone, so Close is skipped. Disconnect still runs in the
              // finally block.
              queue = null; // The connection is gone, so don't try to close the queue
              break;
          }

          throw; // rethrow exception
        }
        catch (Exception)
        {
          throw; // rethrow exception
        }
        finally
        {
          // Close the queue if we can
          if (queue != null)
            queue.Close();

          // Disconnect from the queue manager
          if (qm != null)
            qm.Disconnect();
        }
      }
    } // Inner class InternalDotNetMonitorTran
  } // Class DotNetMonitorTran
} // Namespace runmqdnm
