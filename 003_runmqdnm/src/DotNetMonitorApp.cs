/*
 * Runs a pool of worker threads that process messages from one queue. ParseCommandLine fills the
 * settings from command-line switches or from a trigger message. InitInstance then connects to the
 * queue manager, opens the queue for inquire and set, reads backout and dead-letter settings,
 * allows puts on the queue, and loads the assembly and class that will handle messages.
 * MonitorQueue starts minGetters threads through CreateMonitorThread and blocks until
 * SetThreadState signals that work has stopped. It then waits for every slot's completion event
 * and for other input handles to close, allows puts again and disconnects. SetThreadState runs
 * under a mutex, may start extra threads up to maxThreads, and disables puts on the first ENDED
 * state.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.EnterpriseServices;

using IBM.WMQ;
using IBM.WMQMonitor;

namespace runmqdnm
{
    /// <summary>
    /// A simple program to be triggered when a message arrives.
    /// </summary>
    [GuidAttribute("552B3310-F5DD-11D8-8EEC-000255194318")]
    public class DotNetMonitorApp : DotNetMonitorBaseObject
    {
        const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/DotNetMonitorApp.cs"; // Needed for a .exe so that SCCS 'what' finds the sccsid!
        public DotNetMonitorApp()
        {
        }

        // variables corresponding to command line parameters
        private string qmName = "";
        /// <summary>
        /// Holds -2 until "-t" is given, so ParseCommandLine can tell "not given" apart from -1.
        /// ParseCommandLine then turns it into milliseconds, or leaves it at -1.
        /// </summary>
        private int timeout = -2;
        /// <summary>
        /// Sets the size of every per-slot array made in InitInstance, so thread IDs run from 0 to
        /// maxThreads - 1. It comes from "-n" and must be at least AMQ_MIN_MAX_THREADS.
        /// </summary>
        private int maxThreads = 20;
        /// <summary>
        /// Stays -1 until "-s" sets it. If it is still -1, InitInstance chooses a default based on
        /// whether the handler class needs transactions.
        /// </summary>
        private int syncpointOption = -1;
        /// <summary>
        /// Built at the end of InitInstance from the syncpoint, conversion and fail-if-quiescing
        /// flags, then copied into each worker.
        /// </summary>
        private int gmoOptions = -1;
        /// <summary>
        /// Set by "-p". InitInstance replaces -1 with MQPMO_PASS_ALL_CONTEXT.
        /// </summary>
        private int pmoOptions = -1;
        /// <summary>
        /// -1 means "read the queue's own backout threshold". 0 means dead-letter and backout queue
        /// names are never looked up.
        /// </summary>
        private int backoutThreshold = -1;
        /// <summary>
        /// The number of threads MonitorQueue starts. SetThreadState tries to keep this many slots
        /// in DEFINED, ACTIVE or GETTING. ParseCommandLine lowers it to maxThreads when it is
        /// larger.
        /// </summary>
        private int minGetters = 1;
        private string runmqdnmLocation = "";

        /// <summary>
        /// The highest slot ever passed to CreateMonitorThread, or -1 before the first one. It only
        /// grows, and it limits the slot scan in SetThreadState and the set of completion events
        /// MonitorQueue waits on.
        /// </summary>
        private int threadHighWater = -1;   // Arrays are unused above this element
        private char[] VALID_OPT_INITIATORS = {'-', '/'};
        /// <summary>
        /// A switch is matched by the first entry that its text starts with, once the leading '-'
        /// or '/' is removed. The index of that entry is then kept in optIdx while the switch's
        /// value is read.
        /// </summary>
        private string[] VALID_OPTS = {"m", "q", "a", "c", "t", "u", "n", "s", "d", "b", "r", "p", "?"};
        private string[] INVALID_OPTS = {"ft", "g"};
        const int AMQ_MIN_TIMEOUT = -1;
        const int AMQ_MAX_THREADS = 20;
        const int AMQ_MIN_GETTERS = 1;
        const int AMQ_BACKOUT_THRESHOLD = -1;
        const int AMQ_MIN_MAX_THREADS = 1;
        const int AMQ_MIN_MIN_GETTERS = 1;
        const int AMQ_MIN_BACKOUT_THRESHOLD = -1;

        // WMQ methods
        private MQQueueManager qm = null;
        private MQQueue queue = null;

        // WMQ variables
        private string queueName = null; // Queue to monitor
        private string assemblyName = null; // Assembly (dll)
        private string clsName = null;  // Class within Assembly
        private string userParam = null; // Passed to readMessage method
        /// <summary>
        /// Either 0, or MQGMO_CONVERT when "-d" is given. It is ORed into gmoOptions.
        /// </summary>
        private int conversionOption = 0;
        private string backoutQueueName = null;
        /// <summary>
        /// Set when SetThreadState needs another getter but cannot create one because no slot is
        /// free or creation failed. While it is set, any later state change, not just leaving
        /// GETTING, tries again.
        /// </summary>
        private bool getterCreationDeferred = false;
        /// <summary>
        /// Stays null when the backout threshold is 0 or when the queue manager returns a blank
        /// dead-letter queue name.
        /// </summary>
        private string deadQueueName = null;

        // Internal variables
        private Assembly assemblyRef = null; // Reference to the assembly
        private Type classRef = null;   // Reference to the class
        /// <summary>
        /// True when the handler class derives from ServicedComponent. It selects DotNetMonitorTran
        /// over DotNetMonitorNonTran and makes syncpoint the default.
        /// </summary>
        private bool transactionRequired = false;

        // variables corresponding to command line parameters
        private bool triggered = false;

        // Process initiation variables
        private Mutex threadStateMutex = null;
        /// <summary>
        /// Per-slot arrays indexed by thread ID and created in InitInstance with maxThreads
        /// entries. CreateMonitorThread fills one index of each array at a time.
        /// </summary>
        private Thread[] DotNetCaller = null;
        private IDotNetMonitor[] DotNetMonitor = null;
        private ManualResetEvent[] completeEvent = null;
        /// <summary>
        /// Written only while threadStateMutex is held in SetThreadState. Every entry starts as
        /// UNDEFINED.
        /// </summary>
        private state[] threadState = null;
        /// <summary>
        /// Set by the first ENDED change that successfully inhibits puts. After that,
        /// SetThreadState only records states and no longer signals or starts threads.
        /// </summary>
        private bool endedStateSet = false;
        /// <summary>
        /// A manual-reset event that is never reset here. Once SetThreadState sets it,
        /// MonitorQueue's single WaitOne returns and stays passed.
        /// </summary>
        private ManualResetEvent waitThreadsEvent = null;
        /// <summary>
        /// UNDEFINED is the first member, so it is also the default value of a new state array
        /// entry and the value GetThreadState returns for unused slots.
        /// </summary>
        public enum state { UNDEFINED, DEFINED, ACTIVE, GETTING, LOOPING, PROCESSING, EXECUTING, INACTIVE, ENDED };

        /// <summary>
        /// InitInstance sets this to the file location of the assembly that holds this object's
        /// runtime type.
        /// </summary>
        public string RunmqdnmLocation
        {
            get { return runmqdnmLocation; }
            set { runmqdnmLocation = value; }
        }

        //
        // Thread state handling methods
        public void SetThreadState(int threadID, state newState)
        {
            // Records a slot's new state. CreateMonitorThread calls it with DEFINED, and each
            // worker object is given this instance through AppInstance. A request for the state
            // the slot already has does nothing at all, not even signalling.
            state prevState = threadState[threadID];
            TrEntry(rdmTrSetThreadState);
            try
            {
                int idx;
                TrDetail(rdmTrSetThreadState, TRACE_CLUSTER_DATA, "Thread slot " + threadID + " requested state change from " + prevState + " to " + newState);
                if (prevState != newState)
                {      // Ignore a state change request that leaves it in the same state.
                    // WaitOne with no timeout blocks until the mutex is free. A Mutex can be
                    // re-entered by the thread that owns it, which the nested call made through
                    // CreateMonitorThread below relies on.
                    if (threadStateMutex.WaitOne())
                    {
                        try
                        {
                            threadState[threadID] = newState;
                            TrDetail(rdmTrSetThreadState, TRACE_CLUSTER_DATA, "Thread slot " + threadID + " state changed from " + prevState + " to " + newState);

                            if (endedStateSet == false)
                            {
                                // The first ENDED state inhibits puts so no new messages arrive,
                                // then wakes MonitorQueue. The event is set even if inhibiting
                                // puts throws; endedStateSet stays false in that case, so a later
                                // ENDED tries again.
                                if (newState == state.ENDED)
                                {
                                    try
                                    {
                                        GetDisableQueue();
                                        endedStateSet = true;
                                    }
                                    catch (Exception e)
                                    {
                                        TrDetail(rdmTrSetThreadState, TRACE_CLUSTER_DATA, "GetDisableQueue failed with " + e.ToString());
                                    }
                                    waitThreadsEvent.Set();
                                }
                                else if (newState == state.INACTIVE && getterCreationDeferred == false)
                                {
                                    // Only a move from GETTING to INACTIVE wakes MonitorQueue. An
                                    // INACTIVE reached from any other state, or while a getter is
                                    // deferred, falls through to the replenish branch below.
                                    if (prevState == state.GETTING)
                                    {
                                        waitThreadsEvent.Set();
                                    }
                                }
                                else
                                {
                                    // When maxThreads equals minGetters, MonitorQueue has already
                                    // started every slot, so there is nothing to replenish.
                                    if (maxThreads != minGetters)
                                    {
                                        // Replenishing is considered only when this slot just
                                        // stopped getting, or when an earlier attempt was
                                        // deferred.
                                        if (prevState == state.GETTING || getterCreationDeferred == true)
                                        {
                                            int InactiveIdx = -1;
                                            int ActiveOrGetting = 0;
                                            // Scans every slot up to and including threadHighWater.
                                            for (idx = 0; idx <= threadHighWater; idx++)
                                            {
                                                if (threadState[idx] == state.DEFINED || threadState[idx] == state.ACTIVE || threadState[idx] == state.GETTING)
                                                {
                                                    ActiveOrGetting += 1;
                                                }
                                                else if (InactiveIdx == -1 && threadID != idx && threadState[idx] == state.INACTIVE)
                                                {
                                                    InactiveIdx = idx;
                                                }
                                            }
                                            // Cleared before CreateMonitorThread runs. The nested
                                            // SetThreadState(DEFINED) then sees neither GETTING
                                            // nor deferral, so it skips this block instead of
                                            // scanning again.
                                            getterCreationDeferred = false;
                                            // Example: maxThreads 20, minGetters 1, and slot 0
                                            // goes from GETTING to PROCESSING with no other slots
                                            // in use. The count is 0, which is below 1, and no
                                            // INACTIVE slot exists, so slot 1 (threadHighWater +
                                            // 1) is created and started.
                                            if (ActiveOrGetting < minGetters)
                                            {
                                                if (InactiveIdx == -1)
                                                {
                                                    // No INACTIVE slot can be reused, so a new slot just
                                                    // past the high-water mark is used.
                                                    InactiveIdx = threadHighWater + 1;
                                                }
                                                else
                                                {
                                                    // Blocks until the old thread in the reused slot has
                                                    // finished, before CreateMonitorThread replaces that
                                                    // slot's thread, worker and event.
                                                    DotNetCaller[InactiveIdx].Join();
                                                }
                                                // A slot index equal to maxThreads would overrun the
                                                // arrays. In that case creation is deferred until
                                                // some later state change.
                                                if (InactiveIdx < maxThreads)
                                                {
                                                    if (this.CreateMonitorThread(InactiveIdx) == 0)
                                                    {
                                                        DotNetCaller[InactiveIdx].Start();
                                                    }
                                                    else
                                                    {
                                                        // CreateMonitorThread returns non-zero when it
                                                        // fails. The thread is not started, and the next
                                                        // state change retries.
                                                        getterCreationDeferred = true;
                                                    }
                                                }
                                                else
                                                {
                                                    getterCreationDeferred = true;
                                                }
                                            }
                                            if (getterCreationDeferred == true)
                                            {
                                                TrDetail(rdmTrSetThreadState, TRACE_CLUSTER_DATA, "Deferring creation of new getter thread.");
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        finally
                        {
                            threadStateMutex.ReleaseMutex();
                        }
                    }
                }
            }
            finally
            {
                TrExit(rdmTrSetThreadState);
            }
        }

        /// <summary>
        /// Returns UNDEFINED for any slot above threadHighWater.
        /// </summary>
        public state GetThreadState(int threadID)
        {
            state retVal = state.UNDEFINED;
            // Reads the array without taking threadStateMutex.
            if (threadID <= threadHighWater)
            {
                retVal = threadState[threadID];
            }
            return retVal;
        }

        #region Parse commandline

        /// <summary>
        /// Returns 0 on success, otherwise the failing exception type, or
        /// rdmRC_UNEXPECTED_EXCEPTION for any other exception. Errors are shown to the user and
        /// applicationRC is updated before returning. It must run before InitInstance, which reads
        /// every field set here.
        /// </summary>
        public uint ParseCommandLine(string[] args)
        {
            uint rc = 0;
            TrEntry(rdmTrParseCmdLine);
            try
            {
                string arg = null;
                int optIdx = -1;
                int validOptIdx;
                // A list copy of VALID_OPTS, so an option's index can be compared against Count to
                // mean "not found".
                ArrayList cmdLineParms = new ArrayList(VALID_OPTS);
                if (args.Length > 0)
                {
                    ArrayList triggeredUserData = new ArrayList();
                    // When started by a trigger monitor, the first argument is the trigger
                    // message, and every other argument is ignored.
                    if (args[0].StartsWith("TMC "))
                    {                    //  TMC is the prefix of a Trigger Monitor Control message
                        triggered = true;
                        // The queue manager and queue from the trigger message are added first as
                        // "-m" and "-q". Switches in the user data are processed later, so a "-m"
                        // or "-q" in the user data overwrites them.
                        MQTrigger triggerMsg = new MQTrigger(args[0]);
                        triggeredUserData.Add("-m" + triggerMsg.QueueManagerName);
                        triggeredUserData.Add("-q" + triggerMsg.QueueName);
                        TrText(rdmTrParseCmdLine, "Triggered from QMGR '" + triggerMsg.QueueManagerName + "' and QUEUE '" + triggerMsg.QueueName + "'");
                        char[] blank = { ' ' };
                        char[] blankAndQuote = { ' ', '"' };
                        bool quoted = false;
                        string tmp = "";
                        // Joins blank-separated tokens back together inside double quotes. For
                        // user data -a "C:\My Dir\h.dll" the tokens "C:\My and Dir\h.dll" are
                        // joined and stripped to C:\My Dir\h.dll. Empty tokens from repeated
                        // blanks are dropped.
                        foreach (string trigArg in triggerMsg.UserData.Split(blank))
                        {
                            int quoteIdx = trigArg.IndexOf('"');
                            if (quoted)
                            {
                                tmp += " " + trigArg;
                            }
                            else
                            {
                                tmp = trigArg;
                            }
                            // Only a token with exactly one double quote opens or closes a quoted
                            // run. A token such as "abc" with two quotes does not change the mode,
                            // but its quotes are still removed.
                            if (quoteIdx != -1 && trigArg.LastIndexOf('"') == trigArg.IndexOf('"'))
                            {
                                quoted = !quoted;
                            }
                            if (!quoted)
                            {
                                tmp = tmp.Trim(blankAndQuote);
                                tmp = tmp.Replace("\"", "");
                                if (tmp.Length > 0)
                                {
                                    triggeredUserData.Add(tmp);
                                }
                            }
                        }
                        // An unclosed quote keeps the text collected so far. It is trimmed at the
                        // ends, but quotes inside it are not removed.
                        if (quoted)
                        {
                            tmp = tmp.Trim(blankAndQuote);
                            if (tmp.Length > 0)
                            {
                                triggeredUserData.Add(tmp);
                            }
                        }
                    }
                    else
                    {
                        triggeredUserData.AddRange(args);
                    }

                    // When optIdx is -1 the next element must be a switch. Otherwise the element
                    // is the value of the switch at index optIdx.
                    for (int argIdx = 0; argIdx < triggeredUserData.Count; argIdx++)
                    {
                        if (optIdx == -1)
                        {        // Looking for a switch
                            arg = triggeredUserData[argIdx].ToString();
                            validOptIdx = cmdLineParms.Count;
                            // A bare "?" with no switch character asks for usage.
                            if (triggeredUserData[argIdx].ToString().Equals("?"))
                            {
                                throw new DotNetMonitorException(rdmRC_USAGE);
                            }
                            // Only the first character is tested. An element that starts with
                            // neither '-' nor '/' keeps validOptIdx at Count and is rejected
                            // below.
                            if (triggeredUserData[argIdx].ToString().IndexOfAny(VALID_OPT_INITIATORS, 0, 1) != -1)
                            {
                                triggeredUserData[argIdx] = triggeredUserData[argIdx].ToString().Substring(1);
                                validOptIdx = 0;
                                while (validOptIdx < cmdLineParms.Count)
                                {  // Check that the command line options are valid ...
                                    if (triggeredUserData[argIdx].ToString().StartsWith(cmdLineParms[validOptIdx].ToString()))
                                    {
                                        break;       // Found, proceed
                                    }
                                    validOptIdx++;
                                }
                            }
                            if (validOptIdx == cmdLineParms.Count)
                            {
                                throw new DotNetMonitorException(rdmRC_UNEXPECTED_CMD_LINE_OPT, arg);
                            }
                            optIdx = validOptIdx;   // Get ready to read the option value ...
                            // The value can follow the switch letter directly, as in -mQM1. The
                            // letter is removed, and the rest is read as the value in this same
                            // pass of the loop.
                            if (triggeredUserData[argIdx].ToString().Length > cmdLineParms[validOptIdx].ToString().Length)
                            {
                                triggeredUserData[argIdx] = triggeredUserData[argIdx].ToString().Substring(cmdLineParms[validOptIdx].ToString().Length);
                            }
                            else
                            {
                                // A switch given on its own: "-d" takes no value, and "?" asks for
                                // usage. Any other switch waits for the next element.
                                switch (cmdLineParms[optIdx].ToString())
                                {
                                    // Consider methods that do not use arguments here ...
                                    case "d":                     // Convert message data ...
                                        conversionOption = MQC.MQGMO_CONVERT; break;
                                    case "?":
                                        throw new DotNetMonitorException(rdmRC_USAGE);
                                    default:
                                        // Inside a switch within the for loop, continue moves to
                                        // the next argument while optIdx is kept. So with "-m
                                        // QM1", the element "QM1" becomes qmName.
                                        continue;  // Must be an argument parameter, proceed to read the parameter value in next loop ...
                                }
                                optIdx = -1;        // Reset and proceed to read the next command line argument ...
                                continue;
                            }
                        }
                        if (optIdx != -1)
                        {       // Read the valid option parameter ...
                            bool argOK = true;
                            switch (cmdLineParms[optIdx].ToString())
                            {
                                // Consider methods that use arguments here ...
                                case "m":
                                    qmName = triggeredUserData[argIdx].ToString();
                                    TrText(rdmTrParseCmdLine, "Qmgr : '" + qmName + "'");
                                    break;
                                case "q":
                                    queueName = triggeredUserData[argIdx].ToString();
                                    TrText(rdmTrParseCmdLine, "Queue : '" + queueName + "'");
                                    break;
                                case "a":
                                    assemblyName = triggeredUserData[argIdx].ToString();
                                    TrText(rdmTrParseCmdLine, "Assembly : '" + assemblyName + "'");
                                    break;
                                case "c":
                                    clsName = triggeredUserData[argIdx].ToString();
                                    TrText(rdmTrParseCmdLine, "Class : '" + clsName + "'");
                                    break;
                                case "t":
                                    try
                                    {
                                        // A value that is not a number, or is outside the int
                                        // range, makes Convert.ToInt32 throw. That is reported as
                                        // an invalid value for this switch.
                                        timeout = Convert.ToInt32(triggeredUserData[argIdx].ToString());
                                        TrText(rdmTrParseCmdLine, "Timeout : " + timeout);
                                    }
                                    catch (Exception)
                                    {
                                        throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString(), triggeredUserData[argIdx].ToString());
                                    }
                                    break;
                                case "u":
                                    userParam = triggeredUserData[argIdx].ToString();
                                    TrText(rdmTrParseCmdLine, "Param : '" + userParam + "'");
                                    break;
                                case "n":
                                    try
                                    {
                                        maxThreads = Convert.ToInt32(triggeredUserData[argIdx].ToString());
                                        TrText(rdmTrParseCmdLine, "MaxThreads : " + maxThreads);
                                    }
                                    catch (Exception)
                                    {
                                        throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString(), triggeredUserData[argIdx].ToString());
                                    }
                                    break;
                                case "b":
                                    try
                                    {
                                        backoutThreshold = Convert.ToInt32(triggeredUserData[argIdx].ToString());
                                        TrText(rdmTrParseCmdLine, "Backout Threshold : " + backoutThreshold);
                                    }
                                    catch (Exception)
                                    {
                                        throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString(), triggeredUserData[argIdx].ToString());
                                    }
                                    break;
                                case "r":
                                    backoutQueueName = triggeredUserData[argIdx].ToString();
                                    TrText(rdmTrParseCmdLine, "Backout Queue : '" + backoutQueueName);
                                    break;
                                case "s":
                                    // Only the first letter counts, in any case, so "yes", "Y" and
                                    // "y" all give MQGMO_SYNCPOINT. An empty value makes Substring
                                    // throw, which the general catch reports as unexpected.
                                    switch (triggeredUserData[argIdx].ToString().Substring(0, 1).ToUpper())
                                    {
                                        case "Y": syncpointOption = MQC.MQGMO_SYNCPOINT; break;
                                        case "N": syncpointOption = MQC.MQGMO_NO_SYNCPOINT; break;
                                        case "P": syncpointOption = MQC.MQGMO_SYNCPOINT_IF_PERSISTENT; break;
                                        default: throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString(), triggeredUserData[argIdx].ToString());
                                    }
                                    TrText(rdmTrParseCmdLine, "Syncpoint : '" + triggeredUserData[argIdx] + "'");
                                    break;
                                case "p":
                                    switch (triggeredUserData[argIdx].ToString().Substring(0, 1).ToUpper())
                                    {
                                        case "N": pmoOptions = MQC.MQPMO_DEFAULT_CONTEXT; break;
                                        case "I": pmoOptions = MQC.MQPMO_PASS_IDENTITY_CONTEXT; break;
                                        case "A": pmoOptions = MQC.MQPMO_PASS_ALL_CONTEXT; break;
                                        default: throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString(), triggeredUserData[argIdx].ToString());
                                    }
                                    TrText(rdmTrParseCmdLine, "PassContext : '" + triggeredUserData[argIdx] + "'");
                                    break;
                                // Reached by a switch that takes no value but has text attached,
                                // such as "-dx". That is reported as an unexpected option.
                                default:
                                    argOK = false;
                                    break;
                            }
                            if (argOK == true)
                            {
                                optIdx = -1;             // Reset and proceed to read the next command line argument ...
                            }
                            else
                            {
                                throw new DotNetMonitorException(rdmRC_UNEXPECTED_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString());
                            }
                            continue;        // Proceed to next argument ...
                        }
                    }
                    // The last switch was given without a value, for example "-q" at the end of
                    // the arguments.
                    if (optIdx != -1)
                    {       // Option given without a value ...
                        throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-" + cmdLineParms[optIdx].ToString(), "");
                    }
                }

                // Check that all mandatory options have been passed and values are valid.
                if (queueName == null)
                {
                    // These checks also run when there are no arguments at all, so an empty
                    // command line fails here for the missing "-q".
                    throw new DotNetMonitorException(rdmRC_MISSING_CMD_LINE_OPT, "-q");
                }
                if (assemblyName == null)
                {
                    throw new DotNetMonitorException(rdmRC_MISSING_CMD_LINE_OPT, "-a");
                }
                if (maxThreads < AMQ_MIN_MAX_THREADS)
                {
                    throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-n", maxThreads.ToString());
                }
                if (minGetters < AMQ_MIN_MIN_GETTERS)
                {
                    throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-g", minGetters.ToString());
                }
                // When "-t" is absent, a triggered start waits 10 seconds; otherwise the timeout
                // stays at -1.
                if (timeout == -2)
                {    // Default timeout of 10 seconds used with Triggered, otherwise no timeout specified.
                    if (triggered == true)
                    {
                        timeout = 10;
                    }
                    else
                    {
                        timeout = -1;
                    }
                    TrText(rdmTrParseCmdLine, "Timeout set to default (" + timeout + ")");
                }
                // -1 is kept as it is. Other values below -1 are rejected, and the rest go from
                // seconds to milliseconds, so "-t 30" becomes 30000.
                if (timeout != -1)
                {
                    if (timeout < -1)
                    {
                        throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-t", timeout.ToString());
                    }
                    timeout *= 1000;    //  User interface uses seconds, actual timeout value uses milliseconds
                }
                if (backoutThreshold < AMQ_MIN_BACKOUT_THRESHOLD)
                {
                    throw new DotNetMonitorException(rdmRC_INVALID_CMD_LINE_OPT, "-b", backoutThreshold.ToString());
                }
                if (minGetters > maxThreads)
                {
                    minGetters = maxThreads;
                }
            }
            catch (DotNetMonitorException exc_dmq)
            {
                // A usage request returns its code but leaves applicationRC unchanged. Every other
                // parse error marks the command line as invalid.
                if (exc_dmq.exceptionType != rdmRC_USAGE)
                {
                    applicationRC = rdmRC_INVALID_CMD_LINE;
                }
                rc = exc_dmq.exceptionType;
                exc_dmq.DisplayMessage();
            }
            catch (Exception unexpectedException)
            {
                applicationRC = rdmRC_UNEXPECTED;
                rc = rdmRC_UNEXPECTED_EXCEPTION;
                DisplayUnexpectedException(unexpectedException);
                TrException(rdmTrParseCmdLine, unexpectedException);
            }
            finally
            {
                TrExit(rdmTrParseCmdLine, rc);
            }
            return rc;
        }

        #endregion

        #region .NET and WMQ initialization

        // Filter required for GetTypes method to locate an interface type
        // This is the name of a class... so when we find it we stop looking ...
        private static bool TypeNameFilter(Type typeObj, Object interfaceName)
        {
            // A TypeFilter callback used with FindInterfaces. It matches an interface whose string
            // form equals the given criteria string.
            if (typeObj.ToString() == interfaceName.ToString())
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Needs ParseCommandLine to have run first. It connects, opens the queue, sizes the
        /// per-slot arrays, resolves backout settings, allows puts, finds the handler class and
        /// builds gmoOptions. It returns 0 or an error code after showing a message and setting
        /// applicationRC.
        /// </summary>
        public uint InitInstance()
        {
            uint rc = 0;
            TrEntry(rdmTrInitInstance);
            try
            {
                // The monitor's own handle asks for inquire, to read attributes, and set, to
                // change InhibitPut. It never asks for input.
                int monitorOptions = MQC.MQOO_INQUIRE | MQC.MQOO_SET | MQC.MQOO_FAIL_IF_QUIESCING;
                if (pmoOptions == -1)
                {
                    pmoOptions = MQC.MQPMO_PASS_ALL_CONTEXT;
                }

                // connect to queue manager         // Connect to the Queue Manager ...
                qm = new MQQueueManager(qmName);

                // When context is passed on, the queue is opened once with shared input and
                // save-all-context and closed again at once. Any MQException from that open
                // surfaces here, before monitoring starts.
                if (((pmoOptions & MQC.MQPMO_PASS_IDENTITY_CONTEXT) != 0) || ((pmoOptions & MQC.MQPMO_PASS_ALL_CONTEXT) != 0))
                {
                    queue = qm.AccessQueue(queueName, monitorOptions | MQC.MQOO_INPUT_SHARED | MQC.MQOO_SAVE_ALL_CONTEXT);
                    queue.Close();
                }
                // This handle is the one the attribute inquiries, GetEnableQueue, GetDisableQueue
                // and QueryQueueInputCount use, and MonitorQueue closes it at the end.
                queue = qm.AccessQueue(queueName, monitorOptions);

                // All slots are allocated up front, with maxThreads entries each. Thread objects
                // are created later, one slot at a time.
                DotNetCaller = new Thread[maxThreads];
                DotNetMonitor = new IDotNetMonitor[maxThreads];
                completeEvent = new ManualResetEvent[maxThreads];

                threadStateMutex = new Mutex();
                threadState = new state[maxThreads];
                waitThreadsEvent = new ManualResetEvent(false);

                for (int stateIdx = 0; stateIdx < maxThreads; stateIdx++)
                {
                    threadState[stateIdx] = state.UNDEFINED;
                }

                // Without "-b", the threshold is copied from the queue. A resulting 0 skips the
                // dead-letter and backout queue lookups.
                if (backoutThreshold == -1)
                {
                    SetBackoutThresholdFromQueue();
                }
                if (backoutThreshold != 0)
                {
                    SetDeadQueueNameFromQmgr();
                    if (backoutQueueName == null)
                    {
                        SetBackoutQueueNameFromQueue();
                    }
                }

                // Derive dotnetlibrary location from Runmqdnm.exe not Amqmdnet.dll ...
                Assembly assRef = Assembly.GetAssembly(GetType());
                // The location comes from the runtime type of this object, not from the MQ library
                // assembly. Puts are then allowed on the queue before the handler assembly is
                // loaded.
                RunmqdnmLocation = assRef.Location;

                // Allow messages to be put on the queue
                GetEnableQueue();

                // load the assembly
                assemblyRef = Assembly.LoadFrom(assemblyName);
                // Without "-c", every type in the assembly is searched for
                // IBM.WMQMonitor.IMQObjectTrigger. The first match is used, but only when exactly
                // one type implements it.
                if (clsName == null)
                {
                    // epic loop to find Type ...
                    UInt32 implCount = 0;
                    TypeFilter interfaceTypeFilter = new TypeFilter(TypeNameFilter);
                    Type[] typeArray = assemblyRef.GetTypes();
                    foreach (Type t in typeArray)
                    {
                        Type[] interfaceTypeArray = t.FindInterfaces(interfaceTypeFilter, "IBM.WMQMonitor.IMQObjectTrigger");
                        if (interfaceTypeArray.Length > 0)
                        {
                            if (classRef == null)
                            {
                                classRef = t;
                            }
                            implCount++;
                        }
                    }
                    // Two or more implementing types fail with their count. None at all fails with
                    // rdmRC_NOT_ENOUGH_VALID_CLASSES.
                    if (implCount > 1)
                    {
                        DotNetMonitorException dmqExceptionTooMany = new DotNetMonitorException(rdmRC_TOO_MANY_VALID_CLASSES, assemblyName);
                        dmqExceptionTooMany.intValue = (int)implCount;
                        throw dmqExceptionTooMany;
                    }
                    else if (classRef == null)
                    {
                        throw new DotNetMonitorException(rdmRC_NOT_ENOUGH_VALID_CLASSES, assemblyName);
                    }
                }
                else
                {
                    // With throwOnError true, an unknown class name throws. The general catch
                    // below reports that as unexpected.
                    classRef = assemblyRef.GetType(clsName, true);
                }
                transactionRequired = classRef.IsSubclassOf(typeof(ServicedComponent));

                // A class that needs transactions defaults to syncpoint for every message. Other
                // classes default to syncpoint only for persistent messages.
                if (syncpointOption == -1)
                {        // Syncpoint option may be defaulted at this point (no "-s" option) ...
                    if (transactionRequired == true)
                    {
                        syncpointOption = MQC.MQGMO_SYNCPOINT;
                    }
                    else
                    {
                        syncpointOption = MQC.MQGMO_SYNCPOINT_IF_PERSISTENT;
                    }
                }

                gmoOptions = syncpointOption | conversionOption | MQC.MQGMO_FAIL_IF_QUIESCING;

            }
            catch (DotNetMonitorException exc_dmq)
            {
                // Errors here come from the class search, and are shown as invalid command-line
                // input.
                applicationRC = rdmRC_INVALID_CMD_LINE;
                rc = exc_dmq.exceptionType;
                exc_dmq.DisplayMessage();
            }
            catch (MQException exc_mq)
            {
                // The MQ reason code becomes the return value. Known reasons for the queue manager
                // name, availability, queue name and installation each get their own message and
                // applicationRC; any other reason is shown as an unexpected error with the code
                // inserted.
                rc = (uint)exc_mq.ReasonCode;
                CommonServices.SetValidInserts();
                switch (exc_mq.ReasonCode)
                {
                    case MQC.MQRC_Q_MGR_NAME_ERROR:
                        applicationRC = rdmRC_Q_MGR_NAME;
                        CommonServices.CommentInsert1 = qmName;
                        CommonServices.DisplayMessage(null, rdmRC_Q_MGR_NAME_ERROR, 32u);
                        break;
                    case MQC.MQRC_Q_MGR_NOT_AVAILABLE:
                        applicationRC = rdmRC_Q_MGR_UNAVAILABLE;
                        CommonServices.CommentInsert1 = qmName;
                        CommonServices.DisplayMessage(null, rdmRC_Q_MGR_NOT_AVAILABLE, 32u);
                        break;
                    case MQC.MQRC_UNKNOWN_OBJECT_NAME:
                        applicationRC = rdmRC_Q_NAME;
                        CommonServices.CommentInsert1 = queueName;
                        CommonServices.DisplayMessage(qmName, rdmRC_QUEUE_NAME_ERROR, 32u);
                        break;
                    case MQC.MQRC_INSTALLATION_MISMATCH:
                        applicationRC = rdmRC_Q_MGR_UNAVAILABLE;
                        CommonServices.DisplayMessage(null, 536896146u, 32u);
                        break;
                    default:
                        applicationRC = rdmRC_UNEXPECTED;
                        CommonServices.ArithInsert1 = (uint)exc_mq.ReasonCode;
                        CommonServices.DisplayMessage(null, rdmRC_UNEXPECTED_ERROR, 32u);
                        CommonServices.DisplayMessage(null, rdmRC_UNEXPECTED_ERROR, 0xF0000010u);
                        break;
                }
            }
            catch (FileNotFoundException)
            {
                // Raised by Assembly.LoadFrom when the "-a" file does not exist.
                applicationRC = rdmRC_INVALID_CMD_LINE;
                rc = rdmRC_ASSEMBLY_NOT_FOUND;
                CommonServices.SetValidInserts();
                CommonServices.CommentInsert1 = assemblyName;
                CommonServices.DisplayMessage(null, rdmRC_ASSEMBLY_NOT_FOUND, 32u);
                CommonServices.DisplayMessage(null, rdmRC_ASSEMBLY_NOT_FOUND, 0xF0000010u);
            }
            catch (Exception exc)
            {
                applicationRC = rdmRC_UNEXPECTED;
                rc = rdmRC_UNEXPECTED_EXCEPTION;
                DisplayUnexpectedException(exc);
                TrException(rdmTrInitInstance, exc);
            }
            finally
            {
                TrExit(rdmTrInitInstance, rc);
            }
            return rc;
        }

        #endregion

        #region WMQ methods
        /// <summary>
        /// Copies the queue's backout threshold into backoutThreshold. It leaves -1 in place when
        /// the queue manager is not connected, and always returns 0.
        /// </summary>
        private uint SetBackoutThresholdFromQueue()
        {
            uint rc = 0;
            TrEntry(rdmTrSetBackoutThreshold);
            try
            {
                int[] attributeSelector = { MQC.MQIA_BACKOUT_THRESHOLD };
                int[] intAttrs = new int[attributeSelector.Length];

                if (qm.IsConnected)
                {
                    queue.Inquire(attributeSelector, intAttrs, null);
                    backoutThreshold = intAttrs[0];
                }
            }
            finally
            {
                TrExit(rdmTrSetBackoutThreshold, rc);
            }
            return rc;
        }

        /// <summary>
        /// The queue manager returns the name blank-padded to MQ_Q_NAME_LENGTH. Text from the first
        /// blank onward is cut off, so "DLQ1" followed by padding becomes "DLQ1". An all-blank name
        /// becomes null.
        /// </summary>
        private uint SetDeadQueueNameFromQmgr()
        {
            uint rc = 0;
            TrEntry(rdmTrSetDeadQueueName);
            try
            {
                int[] attrs = { MQC.MQCA_DEAD_LETTER_Q_NAME };
                byte[] attrBytes = new byte[MQC.MQ_Q_NAME_LENGTH];
                qm.Inquire(attrs, null, attrBytes);
                deadQueueName = Encoding.ASCII.GetString(attrBytes, 0, MQC.MQ_Q_NAME_LENGTH);
                int spcIdx = deadQueueName.IndexOf(" ");
                switch (spcIdx)
                {
                    case 0: deadQueueName = null;
                        break;
                    case -1: break;
                    default: deadQueueName = deadQueueName.Substring(0, spcIdx);
                        break;
                }
            }
            finally
            {
                TrExit(rdmTrSetDeadQueueName, rc);
            }
            return rc;
        }

        /// <summary>
        /// Reads the queue's backout queue name with the same blank trimming as the dead-letter
        /// name. It is used only when "-r" was not given.
        /// </summary>
        private uint SetBackoutQueueNameFromQueue()
        {
            uint rc = 0;
            TrEntry(rdmTrSetBackoutQueueName);
            // When not connected it returns non-zero and leaves backoutQueueName unchanged. TrExit
            // is called only on the connected path.
            if (qm.IsConnected)
            {
                try
                {
                    int[] attrs = { MQC.MQCA_BACKOUT_REQ_Q_NAME };
                    byte[] attrBytes = new byte[MQC.MQ_Q_NAME_LENGTH];
                    queue.Inquire(attrs, null, attrBytes);
                    backoutQueueName = Encoding.ASCII.GetString(attrBytes, 0, MQC.MQ_Q_NAME_LENGTH);
                    int spcIdx = backoutQueueName.IndexOf(" ");
                    switch (spcIdx)
                    {
                        case 0:
                            backoutQueueName = null;
                            break;
                        case -1: break;
                        default:
                            backoutQueueName = backoutQueueName.Substring(0, spcIdx);
                            break;
                    }
                }
                finally
                {
                    TrExit(rdmTrSetBackoutQueueName, rc);
                }
            }
            else
            {
                rc = 2195;  //comp_connection_broken
            }
            return rc;
        }

        /// <summary>
        /// Allows puts on the monitored queue. This relies on the MQOO_SET option in InitInstance's
        /// open. When not connected it returns non-zero without changing anything.
        /// </summary>
        private uint GetEnableQueue()
        {
            uint rc = 0;
            TrEntry(rdmTrGetEnableQueue);
            if (qm.IsConnected)
            {
                try
                {
                    int[] attrs = { MQC.MQIA_INHIBIT_PUT };
                    int[] intAttrs = new int[1];
                    intAttrs[0] = MQC.MQQA_PUT_ALLOWED;
                    queue.Set(attrs, intAttrs, null);
                }
                finally
                {
                    TrExit(rdmTrGetEnableQueue, rc);
                }
            }
            else
            {
                rc = 2195;  //comp_connection_broken
            }
            return rc;
        }

        /// <summary>
        /// Inhibits puts on the monitored queue, which SetThreadState does on the first ENDED
        /// state. An MQException from Set is not caught here and reaches the caller.
        /// </summary>
        private uint GetDisableQueue()
        {
            uint rc = 0;
            TrEntry(rdmTrGetDisableQueue);
            if (qm.IsConnected)
            {
                try
                {
                    int[] attrs = { MQC.MQIA_INHIBIT_PUT };
                    int[] intAttrs = new int[1];
                    intAttrs[0] = MQC.MQQA_PUT_INHIBITED;
                    queue.Set(attrs, intAttrs, null);
                }
                finally
                {
                    TrExit(rdmTrGetDisableQueue, rc);
                }
            }
            else
            {
                rc = 2195;  //comp_connection_broken
            }
            return rc;
        }

        /// <summary>
        /// Returns how many handles currently have the queue open for input. The monitor's own
        /// handle is not among them, because it was opened without input. It returns 0 when not
        /// connected.
        /// </summary>
        private int QueryQueueInputCount()
        {
            int retVal = 0;
            TrEntry(rdmTrQueryQueueInputCount);
            if (qm.IsConnected)
            {
                try
                {
                    int[] attributeSelector = { MQC.MQIA_OPEN_INPUT_COUNT };
                    int[] intAttrs = new int[attributeSelector.Length];

                    queue.Inquire(attributeSelector, intAttrs, null);
                    retVal = intAttrs[0];
                }
                finally
                {
                    TrExit(rdmTrQueryQueueInputCount, (uint)retVal);
                }
            }
            return retVal;
        }
        #endregion

        #region Monitor methods

        /// <summary>
        /// Call only after InitInstance has succeeded. It runs the threads, blocks until they
        /// finish, then allows puts again and always closes the queue and disconnects in its
        /// finally block.
        /// </summary>
        public void MonitorQueue()
        {
            uint rc = 0;
            TrEntry(rdmTrMonitorQueue);
            try
            {
                // create requested number of getter threads
                for (int threadIdx = 0; threadIdx < minGetters; threadIdx++)
                {
                    // Every starting slot is created before any thread starts. Slots 0 to
                    // minGetters - 1 therefore exist, and threadHighWater is set, before a worker
                    // can report a state.
                    CreateMonitorThread(threadIdx);
                }

                // start the threads
                for (int threadIdx = 0; threadIdx < minGetters; threadIdx++)
                {
                    DotNetCaller[threadIdx].Start();
                }

                // wait for threads to end
                waitThreadsEvent.WaitOne();

                // Copies the completion events of slots 0 to threadHighWater as they are after the
                // wake-up, including slots SetThreadState has added.
                ManualResetEvent[] complete = new ManualResetEvent[threadHighWater + 1];
                for (int threadIdx = 0; threadIdx <= threadHighWater; threadIdx++)
                {
                    complete[threadIdx] = completeEvent[threadIdx];
                }
                // Blocks until every copied slot's completion event is signalled.
                WaitHandle.WaitAll(complete);

                // Wait for other input handles on the queue to close
                for (int idx = AMQ_MAX_THREADS; QueryQueueInputCount() > 0 && idx > 0; idx--)
                {
                    // Polls once a second while other handles still have the queue open for input,
                    // AMQ_MAX_THREADS times at most (about 20 seconds). Puts are allowed again
                    // after that.
                    System.Threading.Thread.Sleep(1000);
                }

                // Put the queue back to normal
                GetEnableQueue();
            }
            catch (MQException exc_mq)
            {
                // The reason code is returned through rc. For a broken connection or a stopping
                // queue manager no message is shown; any other reason is shown as unexpected.
                rc = (uint)exc_mq.ReasonCode;
                switch (exc_mq.ReasonCode)
                {
                    case MQC.MQRC_CONNECTION_BROKEN:
                    // Setting queue to null makes the finally block below skip closing a handle on
                    // a connection that has already gone.
                    case MQC.MQRC_Q_MGR_STOPPING: queue = null;   // nullify the queue so we don't try to close it later
                        break;
                    default:
                        CommonServices.SetValidInserts();
                        CommonServices.ArithInsert1 = (uint)exc_mq.ReasonCode;
                        CommonServices.DisplayMessage(qmName, rdmRC_UNEXPECTED_ERROR, 32u);
                        CommonServices.DisplayMessage(qmName, rdmRC_UNEXPECTED_ERROR, 0xF0000010u);
                        break;
                }
            }
            catch (Exception exc)
            {
                rc = rdmRC_UNEXPECTED_EXCEPTION;
                DisplayUnexpectedException(exc);
                TrException(rdmTrMonitorQueue, exc);
            }
            finally
            {
                try
                {
                    // Exceptions from close or disconnect are only traced, so they never replace
                    // the result of the main try.
                    if (queue != null)
                    {
                        if (queue.IsOpen)
                        {
                            queue.Close();              // close the queue
                        }
                    }
                    if (qm != null)
                    {
                        if (qm.IsConnected)
                        {
                            qm.Disconnect();
                        }
                    }
                }
                catch (Exception exc)
                {
                    TrException(rdmTrMonitorQueue, exc);
                }
                TrExit(rdmTrMonitorQueue, rc);
            }
        }

        /// <summary>
        /// Builds the worker object and thread for one slot without starting the thread. Callers
        /// call Start themselves. It returns 0, or rdmRC_UNEXPECTED_EXCEPTION after showing the
        /// error.
        /// </summary>
        private uint CreateMonitorThread(int threadID)
        {
            uint rc = 0;
            TrEntry(rdmTrCreateMonitorThread);
            try
            {
                lock (this)
                {
                    // Only raises the high-water mark, so reusing a lower slot never shrinks it.
                    if (threadID > threadHighWater) threadHighWater = threadID;
                }

                // A class derived from ServicedComponent gets the transactional worker; any other
                // class gets the non-transactional one.
                if (transactionRequired == true)
                {
                    DotNetMonitor[threadID] = new DotNetMonitorTran();
                }
                else
                {
                    DotNetMonitor[threadID] = new DotNetMonitorNonTran();
                }
                // A new non-signalled event for each creation. MonitorQueue waits on these events
                // to learn that each slot has finished.
                completeEvent[threadID] = new ManualResetEvent(false);

                DotNetMonitor[threadID].AppInstance = this;
                DotNetMonitor[threadID].ClassRef = classRef;
                DotNetMonitor[threadID].CompleteEvent = completeEvent[threadID];
                DotNetMonitor[threadID].QMgrName = qmName;
                DotNetMonitor[threadID].QueueName = queueName;
                DotNetMonitor[threadID].Timeout = timeout;
                // With a fixed pool, each worker loops with the user's timeout. Otherwise the loop
                // timeout is 5000 ms, while Timeout still carries the user's value.
                if (maxThreads == minGetters)
                {
                    DotNetMonitor[threadID].LoopTimeout = timeout;
                }
                else
                {
                    DotNetMonitor[threadID].LoopTimeout = 5000;
                }
                DotNetMonitor[threadID].Param = userParam;
                DotNetMonitor[threadID].BackoutThreshold = backoutThreshold;
                DotNetMonitor[threadID].BackoutQueueName = backoutQueueName;
                DotNetMonitor[threadID].DeadQueueName = deadQueueName;
                DotNetMonitor[threadID].ThreadID = threadID;

                DotNetMonitor[threadID].GMOOptions = gmoOptions;
                DotNetMonitor[threadID].PMOOptions = pmoOptions;
                DotNetMonitor[threadID].Triggered = this.triggered;

                // set up the thread
                DotNetCaller[threadID] = new Thread(new ThreadStart(DotNetMonitor[threadID].ProcessQueue));
                // The apartment state must be set before Start, which the callers call only after
                // this method returns.
                DotNetCaller[threadID].SetApartmentState(ApartmentState.STA);
                // Runs while threadStateMutex may already be held by the same thread, if called
                // from SetThreadState. The mutex is re-entered, not deadlocked.
                SetThreadState(threadID, state.DEFINED);
            }
            catch (Exception exc)
            {
                // A non-zero result makes SetThreadState defer the getter and keeps MonitorQueue's
                // caller from learning of it directly, because MonitorQueue ignores the value.
                rc = rdmRC_UNEXPECTED_EXCEPTION;
                DisplayUnexpectedException(exc);
                TrException(rdmTrCreateMonitorThread, exc);
            }
            finally
            {
                TrExit(rdmTrCreateMonitorThread, rc);
            }
            return rc;
        }
        #endregion
    }
}
