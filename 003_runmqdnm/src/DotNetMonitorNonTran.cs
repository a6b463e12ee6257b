/*
 * Runs one monitor thread that drains a queue. ProcessQueue connects to the queue manager and
 * opens the input queue. It then repeatedly creates an InternalDotNetMonitorNonTran, whose
 * ProcessMessage gets one message under the configured options. That message either goes to a
 * reflectively created IMQObjectTrigger or is diverted to a backout or dead-letter queue, and its
 * get is committed or backed out on its own. Settings reach the inner class through Parent's
 * properties, and each stage reports thread state to AppInstance. The loop ends on an empty queue
 * or a rethrown error, after which the finally block disconnects, records INACTIVE or ENDED, and
 * sets CompleteEvent.
 */
using System;
using System.Text;
using System.EnterpriseServices;
using System.Runtime.InteropServices;

using IBM.WMQ;
using IBM.WMQMonitor;

namespace runmqdnm
{
  [Guid("552B3311-F5DD-11D8-8EEC-000255194318")]
  public class DotNetMonitorNonTran : DotNetMonitorBaseObject, IDotNetMonitor
  {
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/DotNetMonitorNonTran.cs" ;
    // Define Field Names
    private const int AMQ_DTC_TIMEOUT = 30000;

    /// <summary>
    /// Syncpoint by default, so each get joins a unit of work that ProcessMessage ends with Commit
    /// or Backout. The wait option is added per get only when Timeout is non-zero.
    /// </summary>
    private int gmoOptions = MQC.MQGMO_SYNCPOINT;
    /// <summary>
    /// These bits decide whether the input queue is opened to save context, and which pass-context
    /// open option the bad-message queues use.
    /// </summary>
    private int pmoOptions = MQC.MQPMO_PASS_ALL_CONTEXT;

    private DotNetMonitorApp appInstance;
    private System.Type classRef;
    private string qmName;
    private string queueName;
    private int timeout;
    /// <summary>
    /// Caps Timeout on the first get when Timeout is unlimited or larger than this value.
    /// </summary>
    private int loopTimeout;
    /// <summary>
    /// Zero marks the first get. ProcessQueue resets it before the loop and increments it after
    /// every iteration that leaves messages possibly remaining.
    /// </summary>
    private int loopCount;
    private string param;
    private int threadID;
    private int backoutThreshold;
    private string backoutQueueName;
    private string deadQueueName;
    private bool triggered;
    /// <summary>
    /// Published so that ProcessBadMessage can use the open input queue as the context reference
    /// for the messages it forwards.
    /// </summary>
    private MQQueue inputQueue;
    /// <summary>
    /// Set in ProcessQueue's finally block after the final thread state is recorded, whether
    /// processing succeeded or failed.
    /// </summary>
    private System.Threading.ManualResetEvent completeEvent;

    //-----------------------------------------------------------------------
    // Access methods
    //-----------------------------------------------------------------------

    public DotNetMonitorApp AppInstance
    {
      get { return appInstance; }
      set { appInstance = value; }
    }

    public int ThreadID
    {
      get { return threadID; }
      set { threadID = value; }
    }

    public System.Type ClassRef
    {
      get { return classRef; }
      set { classRef = value; }
    }

    public string Param
    {
      get { return param; }
      set { param = value; }
    }

    public System.Threading.ManualResetEvent CompleteEvent
    {
      get { return completeEvent; }
      set { completeEvent = value; }
    }

    public string QMgrName
    {
      get { return qmName; }
      set { qmName = value; }
    }

    public string QueueName
    {
      get { return queueName; }
      set { queueName = value; }
    }

    public int Timeout
    {
      get { return timeout; }
      set { timeout = value; }
    }

    public int LoopTimeout
    {
      get { return loopTimeout; }
      set { loopTimeout = value; }
    }
    public int LoopCount
    {
      get { return loopCount; }
      set { loopCount = value; }
    }

    public bool Triggered
    {
      get { return triggered; }
      set { triggered = value; }
    }

    public int BackoutThreshold
    {
      get { return backoutThreshold; }
      set { backoutThreshold = value; }
    }

    public string BackoutQueueName
    {
      get { return backoutQueueName; }
      set { backoutQueueName = value; }
    }

    public string DeadQueueName
    {
      get { return deadQueueName; }
      set { deadQueueName = value; }
    }

    public int GMOOptions
    {
      get { return gmoOptions; }
      set { gmoOptions = value; }
    }

    public int PMOOptions
    {
      get { return pmoOptions; }
      set { pmoOptions = value; }
    }

    public MQQueue InputQueue
    {
      get { return inputQueue; }
      set { inputQueue = value; }
    }
    //-----------------------------------------------------------------------
    // ProcessQueue
    //-----------------------------------------------------------------------
    //
    // This method loops getting a message from the input queue and processing it.
    // It uses a non-transactional approach.
    // The gmo options, wait interval etc are specified in the connection definition
    // The loops ends when the get times out
    // Each message get is committed or backed out on its own
    //
    // Messages whose backout count reaches the backout threshold
    // are moved to the backout queue, or else to the dead queue
    //

    public void ProcessQueue()
    {
      uint completionCode = 0;
      MQQueueManager qm = null;
      MQQueue queue = null;
      bool wereMoreMessages = true;

      // ACTIVE is recorded before the try, so a failed connect or open still reaches the finally
      // block that records INACTIVE or ENDED.
      AppInstance.SetThreadState(ThreadID, DotNetMonitorApp.state.ACTIVE);
      DotNetMonitorBaseObject.TrEntry(DotNetMonitorBaseObject.etDNM_PROCESSQ);

      //
      // Process all messages from the input queue
      //
      try
      {
        //
        // Connect to the queue manager and queue
        //
        int options = MQC.MQOO_INPUT_AS_Q_DEF | MQC.MQOO_INQUIRE | MQC.MQOO_FAIL_IF_QUIESCING;
        qm = new MQQueueManager(QMgrName);

        // A put that passes identity or all context refers to the input queue, so that queue must
        // save the context of the messages taken from it.
        if ((PMOOptions & MQC.MQPMO_PASS_IDENTITY_CONTEXT) != 0 || (PMOOptions & MQC.MQPMO_PASS_ALL_CONTEXT) != 0)
        {
          options |= MQC.MQOO_SAVE_ALL_CONTEXT;
        }

        queue = qm.AccessQueue(QueueName, options);

        InputQueue = queue;

        //
        // Read and process messages from the queue, until the queue is empty
        //
        loopCount = 0;
        while (wereMoreMessages)
        {
          try
          {
            // A new inner object is created for each message. ProcessMessage commits or backs out
            // before it returns or throws, so every message is its own unit of work.
            InternalDotNetMonitorNonTran internalGetter = new InternalDotNetMonitorNonTran();

            internalGetter.Parent = this;

            // If message processed successfully, then the single transaction is committed
            internalGetter.ProcessMessage(qm, queue);
          }
          catch (DotNetMonitorException ex)
          {
            // Fills the inserts for display. The threshold becomes the arithmetic insert, the
            // queue manager name becomes the display's first argument, and the queue name becomes
            // a comment insert. strValue3 already holds the destination queue when ProcessMessage
            // set one.
            ex.intValue = BackoutThreshold;
            ex.strValue1 = QMgrName;
            ex.strValue2 = QueueName;
            ex.DisplayMessage();
            // A bad message will be treated N times before being backed out.
            // Once backed out, the bad message is treated as "successful"
            // Any other exceptions are treated as unsuccessful
            if (ex.exceptionType != DotNetMonitorBaseObject.rdmRC_BAD_MESSAGE_SUCCESS)
            {
              throw;
            }
          }
          catch (IBM.WMQ.MQException ex)
          {
            switch (ex.ReasonCode)
            {
              // No message within the wait interval is the normal end. completionCode stays 0, so
              // the thread ends INACTIVE.
              case MQC.MQRC_NO_MSG_AVAILABLE:
                wereMoreMessages = false;
                break;
              case MQC.MQRC_FORMAT_ERROR:
                // A format error ends processing unless
                // a backout threshold is specified
                if (BackoutThreshold == 0)
                {
                  throw;
                }
                break;
              default:
                throw;
            }
          }

          // Indicate last time we spoke to dnm
          // Set the state to LOOPING only if messages may remain on queue
          if (wereMoreMessages)
          {
            AppInstance.SetThreadState(ThreadID, DotNetMonitorApp.state.LOOPING);
            // Once this counter is past zero, ProcessMessage no longer caps Timeout or sets the
            // GETTING state.
            loopCount++;
          }
        } // End loop
      }
      catch (DotNetMonitorException ex)
      {
        // Reached, for example, by a bad message that neither the backout queue nor the dead queue
        // accepted. The identifier becomes the completion code, so the thread ends in ENDED state.
        DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_UNEXPECTED;
        completionCode = ex.exceptionType;
      }
      catch (MQException ex)
      {
        int reason = ex.ReasonCode;
        switch (reason)
        {
          case MQC.MQRC_CONNECTION_BROKEN:
            DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_Q_MGR_UNAVAILABLE;
            // Clearing the reference skips Close in the finally block, but Disconnect is still
            // attempted there.
            queue = null;
            break;
          case MQC.MQRC_Q_MGR_STOPPING:
            DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_Q_MGR_STOPPING;
            queue = null;
            break;
          case MQC.MQRC_Q_MGR_QUIESCING:
            DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_Q_MGR_STOPPING;
            break;
          case MQC.MQRC_GET_INHIBITED:
            // This is an expected reason code and hence does not need to be changed
            // No further action is needed here.
            break;
          default:
            // Assume all other reason codes are unexpected
            DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_UNEXPECTED;
            CommonServices.SetValidInserts();
            CommonServices.ArithInsert1 = (uint)ex.ReasonCode;
            CommonServices.DisplayMessage(QMgrName, DotNetMonitorBaseObject.rdmRC_UNEXPECTED_ERROR, 0x00000020);
            CommonServices.DisplayMessage(QMgrName, DotNetMonitorBaseObject.rdmRC_UNEXPECTED_ERROR, 0xF0000010);
            break;
        }
        // The reason code becomes the completion code. A non-zero code ends the thread in ENDED
        // state, so even an inhibited get stops this thread.
        completionCode = (uint)ex.ReasonCode;
      }
      catch (System.Exception ex)
      {
        DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_UNEXPECTED;
        completionCode = DotNetMonitorBaseObject.rdmRC_UNEXPECTED_EXCEPTION;
        DotNetMonitorBaseObject.DisplayUnexpectedException(ex);
        DotNetMonitorBaseObject.TrException(DotNetMonitorBaseObject.etDNM_PROCESSQ, ex);
      }
      finally
      {
        // A failure to close or disconnect is traced, and it replaces any earlier completion code
        // with the unexpected-exception code.
        try
        {
          if (queue != null)
          {
            queue.Close();
          }
          if (qm != null)
          {
            qm.Disconnect();
          }
        }
        catch (System.Exception ex)
        {
          DotNetMonitorBaseObject.applicationRC = DotNetMonitorBaseObject.rdmRC_UNEXPECTED;
          completionCode = DotNetMonitorBaseObject.rdmRC_UNEXPECTED_EXCEPTION;
          DotNetMonitorBaseObject.TrException(DotNetMonitorBaseObject.etDNM_PROCESSQ, ex);
        }

        if (completionCode == 0)
        {
          AppInstance.SetThreadState(ThreadID, DotNetMonitorApp.state.INACTIVE);
        }
        else
        {
          AppInstance.SetThreadState(ThreadID, DotNetMonitorApp.state.ENDED);
        }

        DotNetMonitorBaseObject.TrExit(DotNetMonitorBaseObject.etDNM_PROCESSQ, completionCode);
        // Set last, after the state and trace updates, so a waiter woken by the event sees the
        // final thread state.
        CompleteEvent.Set();
      }
    }
    //-----------------------------------------------------------------------
    // InternalDotNetMonitorNonTran
    //-----------------------------------------------------------------------
    //
    // This second Inner class so that exceptions THROWn causes a Roll back of the transaction
    //
    [Guid("552B3312-F5DD-11D8-8EEC-000255194318")]
    public class InternalDotNetMonitorNonTran : DotNetMonitorBaseObject
    {
      private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/DotNetMonitorNonTran.cs" ;

      // Where a bad message was put
      private const int BM_BACKOUT_QUEUE = 1;
      private const int BM_DEAD_QUEUE = 2;

      private DotNetMonitorNonTran parent;

      public DotNetMonitorNonTran Parent
      {
        get { return parent; }
        set { parent = value; }
      }

      /// <summary>
      /// Tries the backout queue first (only when tryBackoutQueue is set and a name exists), then
      /// the dead queue, and returns which one took the message. Put failures are traced and
      /// swallowed, so the caller decides by the return value alone. Under syncpoint, the put joins
      /// the get's unit of work.
      /// </summary>
      private int ProcessBadMessage(MQQueueManager qm, MQMessage message, bool bUnderSyncpoint, bool tryBackoutQueue, int badReason)
      {
        int openOptions = MQC.MQOO_OUTPUT;
        MQQueue queueBackout = null;
        MQQueue queueDead = null;
        int state = 0;
        DotNetMonitorBaseObject.TrEntry(DotNetMonitorBaseObject.etDNM_BADMSG);
        try
        {
          MQPutMessageOptions pmo = new MQPutMessageOptions();

          pmo.Options = Parent.PMOOptions;
          if (bUnderSyncpoint)
          {
            pmo.Options |= MQC.MQPMO_SYNCPOINT;
          }

          // The input queue is kept as the context source only when a pass-context option is set.
          // Identity is checked first, so it wins when both bits are present.
          pmo.ContextReference = Parent.InputQueue;

          if ((Parent.PMOOptions & MQC.MQPMO_PASS_IDENTITY_CONTEXT) != 0)
          {
            openOptions |= MQC.MQOO_PASS_IDENTITY_CONTEXT;
          }
          else
          {
            if ((Parent.PMOOptions & MQC.MQPMO_PASS_ALL_CONTEXT) != 0)
            {
              openOptions |= MQC.MQOO_PASS_ALL_CONTEXT;
            }
            else
            {
              pmo.ContextReference = null;
            }
          }

          // A backout queue with the same name as the dead queue only produces a trace line. The
          // backout put is still tried first.
          if (tryBackoutQueue && Parent.BackoutQueueName != null && Parent.DeadQueueName != null
            && Parent.BackoutQueueName.Equals(Parent.DeadQueueName))
          {
            DotNetMonitorBaseObject.TrText(DotNetMonitorBaseObject.etDNM_BADMSG, "Specified backout queue is dead queue '" + Parent.BackoutQueueName + "'");
          }

          // Bad message procesing order
          // 1. Backout Q
          // 2. Dead Q
          //
          if (tryBackoutQueue && state == 0 && Parent.BackoutQueueName != null)
          {
            try
            {
              queueBackout = qm.AccessQueue(Parent.BackoutQueueName, openOptions);
              queueBackout.Put(message, pmo);
              state = BM_BACKOUT_QUEUE;
            }
            catch (MQException ex)
            {
              switch (ex.ReasonCode)
              {
                case MQC.MQRC_CONNECTION_BROKEN:
                case MQC.MQRC_Q_MGR_STOPPING:
                  // Clearing the reference skips Close in the finally block once the connection is
                  // lost or stopping.
                  queueBackout = null;
                  break;
              }

              DotNetMonitorBaseObject.TrException(DotNetMonitorBaseObject.etDNM_BADMSG, ex);
            }
            catch (System.Exception ex)
            {
              DotNetMonitorBaseObject.TrException(DotNetMonitorBaseObject.etDNM_BADMSG, ex);
            }
          }

          // Reached when the backout put was not tried or failed, because state is still 0 in
          // either case.
          if (state == 0 && Parent.DeadQueueName != null)
          {
            try
            {
              // The original body is read into a buffer of the message's data length and appended
              // after the header built below.
              byte[] origMsgBuffer = new byte[message.DataLength];
              MQMessage deadMessage = new MQMessage();

              queueDead = qm.AccessQueue(Parent.DeadQueueName, openOptions);
              message.ReadFully(ref origMsgBuffer);
              // Set basic message properties
              deadMessage.CharacterSet = qm.CharacterSet;
              deadMessage.Format = MQC.MQFMT_DEAD_LETTER_HEADER;
              // Build DLH
              deadMessage.WriteString("DLH ");
              deadMessage.WriteInt4(MQC.MQDLH_CURRENT_VERSION);
              deadMessage.WriteInt4(badReason);

              deadMessage.WriteString(Parent.QueueName.PadRight(MQC.MQ_Q_NAME_LENGTH, ' '));
              deadMessage.WriteString(Parent.QMgrName.PadRight(MQC.MQ_Q_MGR_NAME_LENGTH, ' '));
              deadMessage.WriteInt4(message.Encoding);
              deadMessage.WriteInt4(message.CharacterSet);
              deadMessage.WriteString(message.Format);

              // Put application type
              deadMessage.WriteInt4(MQC.MQAT_WINDOWS_NT);

              // The application name field has a fixed length. A shorter path is padded on the
              // right. A longer path keeps its last characters: a path 10 characters over the
              // limit loses its first 10.
              if (Parent.AppInstance.RunmqdnmLocation.Length < MQC.MQ_PUT_APPL_NAME_LENGTH)
              {
                // pad out to the right if insufficient length
                deadMessage.WriteString(Parent.AppInstance.RunmqdnmLocation.PadRight(MQC.MQ_PUT_APPL_NAME_LENGTH, ' '));
              }
              else
              {
                // truncate from left if too great a length
                deadMessage.WriteString(Parent.AppInstance.RunmqdnmLocation.Substring(Parent.AppInstance.RunmqdnmLocation.Length - MQC.MQ_PUT_APPL_NAME_LENGTH));
              }

              // This approach needed for 4 digit year

              System.DateTime dt = System.DateTime.UtcNow;
              deadMessage.WriteString(dt.Year.ToString());
              deadMessage.WriteString(dt.Month.ToString().PadLeft(2, '0'));
              deadMessage.WriteString(dt.Day.ToString().PadLeft(2, '0'));
              deadMessage.WriteString(dt.Hour.ToString().PadLeft(2, '0'));
              deadMessage.WriteString(dt.Minute.ToString().PadLeft(2, '0'));
              deadMessage.WriteString(dt.Second.ToString().PadLeft(2, '0'));
              // Writes the date in UTC as yyyyMMdd and the time as HHmmss, followed by the first
              // two digits of the millisecond value. For 345 ms, firstDigit is 345 % 1000 / 100 =
              // 3 and secondDigit is 345 % 100 / 10 = 4, so "34" is written.
              int firstDigit = dt.Millisecond % 1000 / 100;
              int secondDigit = dt.Millisecond % 100 / 10;
              deadMessage.WriteString(firstDigit.ToString().PadLeft(1, '0'));
              deadMessage.WriteString(secondDigit.ToString().PadLeft(1, '0'));
              // Finish building DLH, append original message
              deadMessage.Write(origMsgBuffer);
              // put to dead queue
              queueDead.Put(deadMessage, pmo);

              state = BM_DEAD_QUEUE;
            }
            catch (MQException ex)
            {
              switch (ex.ReasonCode)
              {
                case MQC.MQRC_CONNECTION_BROKEN:
                case MQC.MQRC_Q_MGR_STOPPING:
                  queueDead = null;
                  break;
              }

              DotNetMonitorBaseObject.TrException(DotNetMonitorBaseObject.etDNM_BADMSG, ex);
            }
            catch (System.Exception ex)
            {
              DotNetMonitorBaseObject.TrException(DotNetMonitorBaseObject.etDNM_BADMSG, ex);
            }
          }
        }
        finally
        {
          if (queueBackout != null)
          {
            queueBackout.Close();
          }
          if (queueDead != null)
          {
            queueDead.Close();
          }
          DotNetMonitorBaseObject.TrExit(DotNetMonitorBaseObject.etDNM_BADMSG);
        }

        return state;
      }

      /// <summary>
      /// Derives whether the get was under syncpoint. SYNCPOINT is checked first, then
      /// NO_SYNCPOINT; with SYNCPOINT_IF_PERSISTENT, the message's persistence decides. A null
      /// argument, or none of these bits, gives false.
      /// </summary>
      private bool WasItUnderSyncpoint(MQMessage message, MQGetMessageOptions gmo)
      {
        bool syncPoint = false;

        if (message != null && gmo != null)
        {
          if ((gmo.Options & MQC.MQGMO_SYNCPOINT) != 0)
          {
            syncPoint = true;
          }
          else if ((gmo.Options & MQC.MQGMO_NO_SYNCPOINT) != 0)
          {
            syncPoint = false;
          }
          else if ((gmo.Options & MQC.MQGMO_SYNCPOINT_IF_PERSISTENT) != 0)
          {
            if (message.Persistence == MQC.MQPER_PERSISTENT)
            {
              syncPoint = true;
            }
            else
            {
              syncPoint = false;
            }
          }
        }
        return syncPoint;
      }

      // Self-contained unit of work to get and process one message

      public void ProcessMessage(MQQueueManager qm, MQQueue queue)
      {
        // Gets one message, processes or diverts it, and commits. On any exception it backs out,
        // except for the listed connection reasons, and rethrows. A successful diversion is
        // reported from the finally block by throwing rdmRC_BAD_MESSAGE_SUCCESS.
        DotNetMonitorBaseObject.TrEntry(DotNetMonitorBaseObject.etDNM_PROCESSMSG);
        MQMessage inputMessage = null;
        MQGetMessageOptions gmo = null;
        int state = 0;

        try
        {
          inputMessage = new MQMessage();

          gmo = new MQGetMessageOptions();
          gmo.WaitInterval = Parent.Timeout;

          // Wait is added only for a non-zero interval. With a zero timeout the get returns at
          // once when the queue is empty.
          if (gmo.WaitInterval == 0)
            gmo.Options = Parent.GMOOptions;
          else
            gmo.Options = Parent.GMOOptions | MQC.MQGMO_WAIT;

          // First loop
          if (Parent.LoopCount == 0)
          {
            // The capped value is stored in Parent after gmo.WaitInterval has already been read.
            // It therefore takes effect from the next get onward.
            if (Parent.Timeout == MQC.MQWI_UNLIMITED || Parent.Timeout > Parent.LoopTimeout)
            {
              Parent.Timeout = Parent.LoopTimeout;
            }
            Parent.AppInstance.SetThreadState(Parent.ThreadID, DotNetMonitorApp.state.GETTING);
          }

          //
          // Get Message
          //
          queue.Get(inputMessage, gmo);
          // We've got a message, so let the world know we're processing it
          Parent.AppInstance.SetThreadState(Parent.ThreadID, DotNetMonitorApp.state.PROCESSING);

          // A threshold of 0 disables diversion. With a threshold of 3, a message whose backout
          // count is 3 or more is diverted instead of being given to the worker.
          if (Parent.BackoutThreshold != 0 && inputMessage.BackoutCount >= Parent.BackoutThreshold)
          {
            bool messageUnderSyncpoint = WasItUnderSyncpoint(inputMessage, gmo);

            state = ProcessBadMessage(qm, inputMessage, messageUnderSyncpoint, true, MQC.MQRC_BACKED_OUT);

            if (state == 0)
            {
              // Neither queue took the message. The general catch backs out the get so the message
              // stays on the input queue, and ProcessQueue then rethrows this identifier and ends
              // the loop.
              throw new DotNetMonitorException(rdmRC_BAD_MESSAGE_FAILURE);
            }
          }
          else
          {
            //
            // Process Message
            //
            // End of tidy up UOW if exception thrown
            IMQObjectTrigger worker = (IMQObjectTrigger)Parent.ClassRef.InvokeMember(null,
              System.Reflection.BindingFlags.CreateInstance
              | System.Reflection.BindingFlags.Instance
              | System.Reflection.BindingFlags.Public
              | System.Reflection.BindingFlags.DeclaredOnly
              | System.Reflection.BindingFlags.NonPublic
              , null, null, null);

            // EXECUTING marks time spent inside the worker, so the catch blocks can trace
            // exceptions raised there.
            Parent.AppInstance.SetThreadState(Parent.ThreadID, DotNetMonitorApp.state.EXECUTING);
            worker.Execute(qm, queue, inputMessage, Parent.Param);
            Parent.AppInstance.SetThreadState(Parent.ThreadID, DotNetMonitorApp.state.PROCESSING);
          }

          // Commit ends the unit of work that holds the get and, when the get was under syncpoint,
          // the bad-message put.
          qm.Commit();
        }
        catch (MQException ex)
        {
          DotNetMonitorApp.state appState = Parent.AppInstance.GetThreadState(Parent.ThreadID);
          if (appState == DotNetMonitorApp.state.EXECUTING)
          {
            DotNetMonitorBaseObject.TrText(DotNetMonitorBaseObject.etDNM_PROCESSMSG, "Exception thrown whilst executing '" + ex.Message + "'");
          }

          // For these three reasons the backout call is skipped. The exception still propagates to
          // ProcessQueue.
          if (ex.ReasonCode != MQC.MQRC_Q_MGR_STOPPING
            && ex.ReasonCode != MQC.MQRC_CONNECTION_BROKEN
            && ex.ReasonCode != MQC.MQRC_CONNECTION_QUIESCING)
          {
            qm.Backout();
          }
          throw;
        }
        catch (System.Exception ex)
        {
          DotNetMonitorApp.state appState = Parent.AppInstance.GetThreadState(Parent.ThreadID);
          if (appState == DotNetMonitorApp.state.EXECUTING)
          {
            DotNetMonitorBaseObject.TrText(DotNetMonitorBaseObject.etDNM_PROCESSMSG, "Exception thrown whilst executing '" + ex.Message + "'");
          }
          qm.Backout();
          throw;
        }
        finally
        {
          DotNetMonitorBaseObject.TrExit(DotNetMonitorBaseObject.etDNM_PROCESSMSG);
          // A non-zero state means the message was diverted. The exception thrown here replaces
          // any exception already in flight, so ProcessQueue displays it and carries on with the
          // next message.
          if (state > 0)
          {
            DotNetMonitorException ex = new DotNetMonitorException(DotNetMonitorBaseObject.rdmRC_BAD_MESSAGE_SUCCESS);
            switch (state)
            {
              case BM_BACKOUT_QUEUE:
                ex.strValue3 = Parent.BackoutQueueName;
                break;
              case BM_DEAD_QUEUE:
                ex.strValue3 = Parent.DeadQueueName;
                break;
            }
            throw ex;
          }
        }
      }
    }
  }
}
