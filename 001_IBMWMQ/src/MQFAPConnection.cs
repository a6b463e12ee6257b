/*
 * Manages one client conversation with a queue manager over a pooled TCP socket, from the first
 * handshake to disconnect. Connect gets a socket from the pool and sets up the exits. InitialFlows
 * then runs the ID exchange, security negotiation, start-conversation flow and authentication in
 * that order; the ID exchange and security negotiation run only on a new socket. Once multiplexing
 * is on, a receive thread queues incoming segments through DeliverData and DeliverExchangeReply.
 * ReceiveData and ExchangeData wait on those queues under their own locks instead of reading the
 * socket. AsyncFailureNotify, QmQuiescing and Disconnect spread failure or shutdown to every
 * conversation listed on the shared socket.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Collections;
using System.Threading;
using System.Diagnostics;
using System.Runtime.InteropServices;

using IBM.WMQ.Nmqi;

namespace IBM.WMQ
{
    ///<summary> 
    ///Represents a managed connection to an MQ queue manager.
    ///</summary>   
    public class MQFAPConnection : NmqiObject
    {

        /// <summary>
        /// SCCS id properties
        /// </summary>
        private const string sccsid = "@(#) lib/dotnet/pc/winnt/nmqi/managed/MQFAPConnection.cs, dotnet, p701, p701-112-140304  1.10.1.24 13/03/21 06:18:52";


        /// <summary>
        /// Product Identifier string
        /// </summary>
        private const string productIdentifier = "MQNM07000000";

        /// the tcp connection
        internal MQTCPConnection conn;


        /// <summary>
        /// Channel definition given to the constructor; it is the key for the pool lookup in
        /// CreateConnection and the source that CreateNegotiatedCD copies on a new socket.
        /// </summary>
        private MQChannelDefinition cd;
        /// <summary>
        /// Working channel definition for the session: a field-by-field copy of cd on a new socket,
        /// or the definition the socket stored after its first negotiation. InitialiseSession
        /// changes it while negotiating and then stores it back on the connection.
        /// </summary>
        private MQChannelDefinition negotiatedCD;
        /// <summary>
        /// Created in Connect after the negotiated definition exists; the exit-loading helpers and
        /// NegotiateSecurity dereference it, so they must run after Connect.
        /// </summary>
        internal MQChannelExitHandler exits;
        /// <summary>
        /// Gates the send and receive exits in SendData, ReceiveData and DeliverExchangeReply; it
        /// stays false until InitialFlows sets it just before SendConnAuth.
        /// </summary>
        internal bool exitsActive;
        /// <summary>
        /// Character set stamped into every TSH and MQID built here; set once in the constructor
        /// and not changed by negotiation.
        /// </summary>
        private ushort ccsid;

        /// <summary>
        /// Starts at protocol level 9 and can only be lowered, by InitialiseSession when the server
        /// flags it, or copied from the socket on a shared connection. It decides which MQID fields
        /// are sent and whether SendConnAuth runs its flow (level 8 or more).
        /// </summary>
        private int fapLevel;
        /// <summary>
        /// Encoding read from each handshake reply TSH and stored on the connection for later
        /// conversations.
        /// </summary>
        private int mqEncoding;
        /// <summary>
        /// Starts at 32758 and can only go down during negotiation. Through the MaxTransmissionSize
        /// property it sizes the receive buffer when ReceiveData reads the socket itself.
        /// </summary>
        private uint maxTransmissionSize;
        /// <summary>
        /// Limits offered to the server in the MQID; they start from negotiatedCD and are lowered
        /// to the server's values when the server flags them.
        /// </summary>
        private ushort maxMessagesPerBatch;
        private uint maxMessageSize;
        private uint messageSequenceWrapValue;
        /// <summary>
        /// Offered heartbeat; lowered to the server's value when flagged, and forced to 0 when the
        /// agreed level is below 4.
        /// </summary>
        private uint heartbeatInterval;
        /// <summary>
        /// Sent as IDFlags in the MQID. Bit 64 is set when the server's IDEFlags carry 64, and
        /// NegotiateSecurity then waits for replies to what it sends.
        /// </summary>
        private int sessFlags;
        private int sessFlags2;
        /// <summary>
        /// Identifiers taken from the server's MQID at level 9 or more; shown code only stores
        /// them.
        /// </summary>
        private int remoteProcessId;
        private int remoteThreadId;
        private int remoteTraceId;

        /// <summary>
        /// Conversations per socket, copied from the negotiated definition when this conversation
        /// joins an existing socket.
        /// </summary>
        private int convPerSocket;
        /// <summary>
        /// Receive thread of the socket. When it is set and multiplexing is on, ReceiveData takes
        /// segments from asyncTSHes instead of reading the socket.
        /// </summary>
        private MQRcvThread rcvThread;

        /// <summary>
        /// conversationID of this fap connection.
        /// </summary>
		private int conversationID;

        /// <summary>
        /// Volatile so that ExchangeData, which reads it without a lock, sees a false written by
        /// Disconnect or Disconnect(fc) on another thread.
        /// </summary>
        private volatile bool connected;
        /// <summary>
        /// Read and written only under waitForTSH: DeliverData and the failure notifiers set it,
        /// and ReceiveData clears it once asyncTSHes is empty.
        /// </summary>
        private bool dataAvailable;
        /// <summary>
        /// Set when the server's IDEFlags carry 64 during InitialiseSession.
        /// </summary>
        private bool serverSecurityExit;

        /// <summary>
        /// Head of a doubly linked list of exchange requests waiting for replies, newest first;
        /// changed only under requestEntryLock.
        /// </summary>
        private MQRequestEntry exchangeRequests;
        /// <summary>
        /// At most one spare request entry, reused by AllocateRequestEntry so that back-to-back
        /// exchanges need not allocate.
        /// </summary>
        private MQRequestEntry cachedExchangeRequest;
        /// <summary>
        /// Created in InitialFlows only when multiplexing is on, otherwise stays null.
        /// </summary>
        private MQProxyQueueManager proxyQueueManager;

        private MQFAP mqfap;

        /// <summary>
        /// synchronization object for waits on asynchronous TSHs
        /// </summary>
        private readonly object waitForTSH = new object();

        /// <summary>
        /// synchronization object for the the list of outstanding exchange requests
        /// </summary>
        private readonly object requestEntryLock = new object();

        /// <summary>
        /// asynchronously stored TSHs
        /// </summary>
        private System.Collections.ArrayList asyncTSHes = new System.Collections.ArrayList();

        /// <summary>
        /// synchronization object for the locking on exit calls
        /// </summary>
        internal object recvExitLocking = new object();
        /// <summary>
        /// Buffer currently being passed through receive exits; while it is non-null,
        /// RequestLockOnExitCall blocks other callers on recvExitLocking.
        /// </summary>
        internal IMQCommsBuffer recvExitTSH;

        /// <summary>
        /// asynchronous failure reason
        /// </summary>
        public System.Exception asyncFailure;

        internal object rcvExitObject = new object();

        /// <summary>
		/// Remote product ID (_[PPVVMMMM])
		/// </summary>
        public byte[] remoteProductId = new byte[12];

        /// <summary>
        /// multiplexing enabled
        /// </summary>
        private bool isMultiplexingEnabled;

        /// <summary>
        /// cache for TSH
        /// </summary>
        private MQTSH tsh = new MQTSH();

        private int globalMessageIndex;

        /// the client configuration.
        private MQClientCfg cfg;

        /// <summary>
        /// private disposer lock. used for accessing private variables and serialization of Fireman requests
        /// </summary>
        internal readonly object disposerLock = new object();

        /// <summary>
        /// Connection handle whose AsyncConsume events are raised when the connection breaks or
        /// quiesces; assigned through the ManHconn property.
        /// </summary>
        private Nmqi.ManagedHconn manHconn;




        /// <summary>
        /// Constructor for MQFAPConnection.
        /// </summary>
        /// <param name="nmqiEnv">Common nmqiEnv instance</param>
        /// <param name="channelDef">the channel definition to use</param>
        internal MQFAPConnection(NmqiEnvironment nmqiEnv, MQChannelDefinition channelDef)
            : base(nmqiEnv)
        {
            int ccsid_int;
            TrConstructor(sccsid, new object[] { nmqiEnv, channelDef });

            // A value of 0 or less in MQCCSID means not set and falls back to the ASCII encoding's
            // Windows code page; a set value such as 1208 is used as given, cast to 16 bits.
            ccsid_int = nmqiEnv.Cfg.GetIntValue(MQClientCfg.ENV_MQCCSID);
            if (ccsid_int <= 0)
            {
                ccsid = (ushort)System.Text.Encoding.ASCII.WindowsCodePage;
            }
            else
            {
                ccsid = (ushort)ccsid_int;
            }

            // Default offer for the initial ID exchange; InitialiseSession only lowers it, and
            // CopyConnectionProperties replaces it on a shared socket.
            maxTransmissionSize = 32758u;
            fapLevel = CommonConstants.MQFAP_PROTOCOL_LEVEL_9;

            cd = channelDef;
            cfg = nmqiEnv.Cfg;
        } /* MQFAPConnection() */

        /// <summary>
        /// Initial connection to queue manager.
        /// </summary>
        /// <param name="compCode">completion code</param>
        /// <param name="reason">reason code</param>
        /// <returns>true if an existing connection was reused; false otherwise</returns>
        internal bool Connect(out int compCode, out int reason)
        {

            uint probeId = 162u;
            TrEntry(probeId, new object[] { "compCode : out", "reason : out" });
            bool existing = false;
            compCode = MQC.MQCC_OK;
            reason = MQC.MQRC_NONE;
            try
            {
                // The pool reports through existing whether the socket was already set up by an
                // earlier conversation; that flag steers every later step here and in
                // InitialFlows.
                CreateConnection(out compCode, out reason, out existing);
                if (compCode == CommonConstants.MQCC_OK)
                {
                    // cd will be replaced with new settings
                    if (CreateNegotiatedCD(out compCode, out reason, existing))
                    {
                        // Exits are built only after the negotiated definition exists, because the
                        // exit handler is constructed from this connection.
                        exits = new MQChannelExitHandler(this);

                        try
                        {
                            // Security exits are loaded only for a new socket, since security
                            // negotiation runs once per socket; send and receive exits are set up
                            // for every conversation, and firstConv tells them whether the socket
                            // is new.
                            if (!existing)
                                InitSecurityExits();
                            InitSendRcvExits(!existing);
                        }
                        catch (MQManagedClientException)
                        {
                            compCode = MQC.MQCC_FAILED;
                            reason = MQC.MQRC_Q_MGR_NOT_AVAILABLE;
                            throw;
                        }
                    }
                }
            }
            finally
            {
                // Any failure leaves compCode not OK (an exception from exit setup sets it before
                // rethrowing), so exits already loaded are ended here before the exception leaves.
                if (compCode != MQC.MQCC_OK && exits != null)
                    exits.TermExits();
                TrExit(probeId);
            }

            // The caller must pass this flag to InitialFlows so that the handshake steps done once
            // per socket are skipped on a shared socket.
            return existing;
        }

        ///Convenience method for calling security exits
        internal void InitSecurityExits()
        {
            uint probeId = 163u;
            TrEntry(probeId);
            try
            {
                exits.LoadExits(11);
                exits.InitializeExits(11, true);
            }
            finally
            {
                TrExit(probeId);
            }
        }

        ///Convenience method for calling message exits
        internal void InitSendRcvExits(bool firstConv)
        {
            uint probeId = 164u;
            TrEntry(probeId, new object[] { firstConv });
            try
            {
                // For each exit kind the load call comes before the initialize call with the same
                // number.
                exits.LoadExits(13);

                exits.InitializeExits(13, firstConv);

                exits.LoadExits(14);

                exits.InitializeExits(14, firstConv);
            }
            finally
            {
                TrExit(probeId);
            }
        }


        private void CreateConnection(out int compCode, out int reason, out bool existing)
        {
            // Gets a socket from the pool and turns each failure into compCode and reason before
            // rethrowing. A managed-client exception becomes MQRC_HOST_NOT_AVAILABLE, an
            // MQException keeps its own codes and anything else becomes MQRC_Q_MGR_NOT_AVAILABLE.
            uint probeId = 165u;
            TrEntry(probeId, new object[] { "compCode : out", "reason : out", "existing : out" });
            compCode = MQC.MQCC_OK;
            reason = MQC.MQRC_NONE;
            existing = false;
            try
            {
                // Find existing connection in the connection pool, or create one if we don't have one.
                conn = env.ConnPool.GetConnection(cd, GetConnectOptions(), out existing);

            }
            catch (MQManagedClientException)
            {
                compCode = MQC.MQCC_FAILED;
                reason = MQC.MQRC_HOST_NOT_AVAILABLE;
                throw;
            }
            catch (MQException mqe)
            {
                TrException(probeId, mqe, 1);
                compCode = mqe.CompCode;
                reason = mqe.Reason;
                throw;
            }
            catch (Exception e)
            {
                TrException(probeId, e, 2);
                compCode = MQC.MQCC_FAILED;
                reason = MQC.MQRC_Q_MGR_NOT_AVAILABLE;
                throw;
            }
            finally
            {
                TrExit(probeId);
            }

        }

        private bool CreateNegotiatedCD(out int compCode, out int reason, bool existing)
        {
            // Builds negotiatedCD for this conversation; a failure sets compCode and reason before
            // the exception is rethrown.
            uint probeId = 166u;
            TrEntry(probeId, new object[] { "compCode : out", "reason : out", existing });
            compCode = MQC.MQCC_OK;
            reason = MQC.MQRC_NONE;


            try
            {
                if (!existing)
                {
                    // On a new socket only the listed fields are copied from cd, and Version is
                    // fixed at level 9 whatever cd holds; every other field keeps the new object's
                    // defaults until negotiation fills it.
                    negotiatedCD = new MQChannelDefinition();
                    negotiatedCD.ChannelName = cd.ChannelName;
                    negotiatedCD.Version = CommonConstants.MQFAP_PROTOCOL_LEVEL_9;
                    negotiatedCD.MaxMessageLength = cd.MaxMessageLength;
                    negotiatedCD.HeartBeatInterval = cd.HeartBeatInterval;
                    negotiatedCD.HdrCompList = cd.HdrCompList;
                    negotiatedCD.MsgCompList = cd.MsgCompList;
                    negotiatedCD.SecurityExit = cd.SecurityExit;
                    negotiatedCD.SecurityUserData = cd.SecurityUserData;
                    negotiatedCD.SendExit = cd.SendExit;
                    negotiatedCD.SendUserData = cd.SendUserData;
                    negotiatedCD.ReceiveExit = cd.ReceiveExit;
                    negotiatedCD.ReceiveUserData = cd.ReceiveUserData;
                    negotiatedCD.ConnectionName = cd.ConnectionName;
                    negotiatedCD.LocalAddress = cd.LocalAddress;
                    negotiatedCD.TransportType = cd.TransportType;
                    negotiatedCD.SharingConversations = cd.SharingConversations;
                }
                else
                {
                    // On a shared socket the socket's stored definition and session values are
                    // reused, so the ID exchange is not repeated.
                    negotiatedCD = conn.ConnectionNegotiatedCD;
                    CopyConnectionProperties();
                }
            }
            catch (MQException mqe)
            {
                TrException(probeId, mqe, 1);
                compCode = mqe.CompCode;
                reason = mqe.ReasonCode;
                throw;
            }
            catch (Exception e)
            {
                TrException(probeId, e, 2);
                compCode = MQC.MQCC_FAILED;
                reason = MQC.MQRC_CHANNEL_CONV_ERROR;
                throw;
            }

            if (compCode != MQC.MQCC_OK)
            {
                TrExit(probeId, false, 1);
                return false;
            }
            else
            {
                TrExit(probeId, true, 2);
                return true;
            }

        } // CreateNegotiatedCD()


        private void CopyConnectionProperties()
        {
            uint probeId = 167u;
            TrEntry(probeId);

            try
            {
                // Copies the values that InitialiseSession stored on the socket, so that each
                // later conversation on the socket uses the same session limits as the first one.
                convPerSocket = negotiatedCD.SharingConversations;
                fapLevel = conn.MQFapLevel;
                heartbeatInterval = (uint)negotiatedCD.HeartBeatInterval;
                maxTransmissionSize = (uint)conn.maxTransmissionSize;
                maxMessageSize = (uint)negotiatedCD.MaxMessageLength;
                maxMessagesPerBatch = (ushort)negotiatedCD.BatchSize;
                messageSequenceWrapValue = (uint)negotiatedCD.SeqNumberWrap;
                mqEncoding = conn.ConnectionMqEncoding;
                rcvThread = conn.rcvThread;
                isMultiplexingEnabled = conn.IsMultiplexingEnabled;
            }
            finally
            {
                TrExit(probeId);
            }
        }



        /// <summary>
        /// Runs the handshake for this conversation and returns true when it ends connected. On a
        /// new socket the order is ID exchange, listing on the socket, security negotiation and
        /// authentication; on a shared socket it is listing, start-conversation flow and
        /// authentication. Failures come back either as false with compCode and reason set or as an
        /// exception thrown by the steps.
        /// </summary>
        internal bool InitialFlows(MQConnectOptions cno, bool existing, String externalProductIdentifier, ref int compCode, ref int reason)
        {
            uint probeId = 168u;
            TrEntry(probeId, new object[] { cno, existing, externalProductIdentifier, compCode, reason });

            compCode = CommonConstants.MQCC_OK;
            reason = CommonConstants.MQRC_NONE;

            try
            {
                // The ID exchange runs only on a new socket; a shared socket already holds the
                // agreed values.
                if (!existing)
                {
                    if (compCode == CommonConstants.MQCC_OK)
                    {
                        if (!InitialiseSession(cno.Options, externalProductIdentifier, ref compCode, ref reason))
                        {
                            connected = false;
                            return connected;
                        }
                    }
                    else
                    {
                        return connected;
                    }
                }

                // Listing happens before the remaining flows, so failure notification and
                // quiescing reach this conversation during those flows too.
                conn.AddFapConnectionToList(this);

                // The TSH kept in this object must use the multiplexed header layout before any
                // further segment is built or read on a multiplexed socket.
                if (IsMultiplexingEnabled && !tsh.multiplexing)
                {
                    tsh.ChangeToMultiplexing();
                }

                // Security negotiation runs once per socket. exitsActive is set only after it, and
                // on a shared socket after the start-conversation flow, so send and receive exits
                // never see the handshake segments.
                if (!existing)
                {
                    if (!NegotiateSecurity(out compCode, out reason))
                    {
                        connected = false;
                        return connected;
                    }
                }

                // if multiplexing mqfap should have a proxy queue manager
                if (IsMultiplexingEnabled)
                {
                    // The proxy queue manager needs the socket's buffer pool, so it is made after
                    // the socket and the multiplexing mode are known.
                    proxyQueueManager = new MQProxyQueueManager(this, conn.commsBufferPool);
                }

                if (existing)
                    if (!SendStartConvFlow(ref compCode, ref reason))
                    {
                        connected = false;
                        return connected;
                    }
                // Exits become active only here, so SendConnAuth and all later traffic pass
                // through the send and receive exits.
                exitsActive = true;
                if (!SendConnAuth(cno, out compCode, out reason))
                {
                    connected = false;
                    return connected;
                }
            }

            finally
            {
                TrExit(probeId);
            }


            connected = true;
            return connected;
        }

        private int GetConnectOptions()
        {
            uint probeId = 169u;
            TrEntry(probeId);

            // Builds the socket option bits from configuration: keepalive on gives 32 and off
            // gives 64, and linger adds 16. For example, keepalive and linger both on give 48, and
            // both off give 64.
            int connectOptions = 0;

            if (env.Cfg.GetBoolValue(MQClientCfg.TCP_KEEPALIVE))
            {
                connectOptions |= 32;
            }
            else
            {
                connectOptions |= 64;
            }

            if (env.Cfg.GetBoolValue(MQClientCfg.TCP_LINGER))
            {
                connectOptions |= 16;
            }

            TrExit(probeId, connectOptions);
            return connectOptions;
        }


        /// <summary>
        /// Runs the initial ID exchange on a new socket and returns true once the values are
        /// agreed. It sends an MQID offering this client's limits and reads the server's reply. It
        /// lowers its own limits to what the server flags and sends again, for up to ten passes.
        /// The agreed values are stored on the connection so that later conversations can copy
        /// them.
        /// </summary>
        internal bool InitialiseSession(int connectionOptions, String externalProductIdentifier, ref int compCode, ref int reason)
        {
            uint probeId = 170u;
            TrEntry(probeId, new object[] { connectionOptions, externalProductIdentifier, compCode, reason });

            bool notOk = false;
            // Caps the number of passes of the negotiation loop below.
            int negotiation = 10;
            MQID id = new MQID();
            int idLength = id.GetLength();
            int dataLength = 0;
            int actualLength = 0;
            IMQCommsBuffer commsBuffer = null;

            // Set up temporary defaults
            ushort negotiatedCcsid = (ushort)System.Text.Encoding.ASCII.WindowsCodePage;
            // Offers start from the negotiated definition and are later lowered to the server's
            // limits.
            maxMessagesPerBatch = (ushort)negotiatedCD.BatchSize;
            messageSequenceWrapValue = (uint)negotiatedCD.SeqNumberWrap;
            maxMessageSize = (uint)negotiatedCD.MaxMessageLength;
            heartbeatInterval = (uint)negotiatedCD.HeartBeatInterval;

            try
            {
                // Bits are ORed into sessFlags, so bits already set stay; sessFlags2 is
                // overwritten each time.
                sessFlags = sessFlags | 37;
                sessFlags2 = 64;

                // SupportsAsyncMode returns true in the shown code. Option bit 65536 then limits
                // the offer to one conversation per socket, and without that bit the definition's
                // own value is offered.
                if (SupportsAsyncMode())
                {
                    if ((connectionOptions & 65536) != 0)
                    {
                        negotiatedCD.SharingConversations = 1;
                    }
                }
                else
                {
                    negotiatedCD.SharingConversations = 0;
                }

                bool moreNegotiation = true;
                bool sendFlow = true;
                // A pass ends the loop unless the reply asks for another offer (moreNegotiation)
                // and passes remain.
                while (negotiation > 0 && moreNegotiation != false)
                {

                    // A new MQID is sent on the first pass and after each reply that asks for
                    // renegotiation; sendFlow follows moreNegotiation at the end of the reply
                    // handling.
                    if (sendFlow)
                    {
                        if (IsMultiplexingEnabled && !tsh.multiplexing)
                        {
                            tsh.ChangeToMultiplexing();
                        }

                        // The TSH length covers the header plus the MQID, and the buffer is taken
                        // from the socket's pool at exactly that size.
                        tsh.Initialize(tsh.GetLength() + idLength, 1, 1, ccsid);
                        commsBuffer = conn.commsBufferPool.AllocateBuffer(tsh.GetLength() + idLength);
                        // Channel name is written right-padded and the queue manager name
                        // blank-padded, so the fixed-width fields hold no leftover bytes.
                        GetBytesRightPad(negotiatedCD.ChannelName, ref id.id.ChannelName);
                        BlankPad(id.id.QueueManagerName);
                        id.id.FapLevel = (byte)fapLevel;
                        id.id.IDFlags = (byte)sessFlags;
                        id.id.IDEFlags = 0;
                        id.id.ErrFlags = 0;
                        id.id.MaxMessageSize = maxMessageSize;
                        id.id.MaxMessagesPerBatch = maxMessagesPerBatch;
                        id.id.MaxTransmissionSize = maxTransmissionSize;
                        id.id.MessageSequenceWrapValue = messageSequenceWrapValue;
                        id.id.Ccsid = ccsid;
                        id.id.IDFlags2 = (byte)sessFlags2;
                        id.id.IDEFlags2 = 0;
                        id.id.HeartbeatInterval = heartbeatInterval;
                        id.id.EFLLength = (ushort)(id.GetLength() - MQID.FIXED_LENGTH);
                        id.id.ErrFlags2 = 0;

                        // Process, thread, trace and product identifiers exist only in the level 9
                        // layout, so they are written only when offering level 9 or more.
                        if (fapLevel >= CommonConstants.MQFAP_PROTOCOL_LEVEL_9)
                        {
                            id.id.Reserved2 = System.BitConverter.GetBytes((short)0);
                            id.id.ConvPerSocket = negotiatedCD.SharingConversations;
                            id.id.IDFlags3 = 0;
                            id.id.IDEFlags3 = 0;

                            // The using block disposes the Process object once its Id has been
                            // read.
                            using (Process proc = Process.GetCurrentProcess())
                            {
                                id.id.ProcessIdentifier = proc.Id;
                            }
                            // traceIdentifier is static, so each MQID built by any connection in
                            // the process takes the next value.
                            id.id.ThreadIdentifier = Thread.CurrentThread.ManagedThreadId;
                            id.id.TraceIdentifier = traceIdentifier;
                            traceIdentifier++;

                            // Exactly 12 ASCII bytes are taken; an external identifier shorter
                            // than 12 characters makes GetBytes throw, and characters after the
                            // twelfth are dropped.
                            if (externalProductIdentifier == null)
                            {
                                System.Text.Encoding.ASCII.GetBytes(productIdentifier, 0, 12, id.id.ProductIdentifier, 0);
                            }
                            else
                            {
                                System.Text.Encoding.ASCII.GetBytes(externalProductIdentifier, 0, 12, id.id.ProductIdentifier, 0);
                            }
                        }

                        // TSH is always clear

                        if (IsMultiplexingEnabled)
                        {
                            tsh.SetConversationId(TSHM_CONVID_PRIMARY);
                            tsh.SetRequestId(MQRcvThread.syncRequestId);
                        }

                        // The TSH is written at offset 0 and the MQID right after it, so
                        // dataLength ends as the full segment length and is then passed on as
                        // actualLength.
                        dataLength = tsh.WriteStruct(commsBuffer.Buffer, 0);
                        dataLength += id.WriteStruct(commsBuffer.Buffer, dataLength);

                        actualLength = dataLength;
                        dataLength = 0;
                        SendData(commsBuffer.Buffer, dataLength, actualLength, commsBuffer.Capacity);
                        commsBuffer.Free();
                        commsBuffer = null;
                    }

                    dataLength = 0;

                    if (IsMultiplexingEnabled && !tsh.multiplexing)
                    {
                        tsh.ChangeToMultiplexing();
                    }

                    // ReceiveData reads the reply into tsh, leaves dataLength at the offset just
                    // past the TSH and actualLength at the received length; the MQID is read from
                    // that offset.
                    IMQCommsBuffer receivedBuffer = ReceiveData(ref tsh, ref dataLength, ref actualLength);

                    negotiatedCcsid = tsh.Ccsid;
                    mqEncoding = tsh.MQEncoding;
                    // Bit 8 of ControlFlags1 in any reply ends the handshake with
                    // MQRC_Q_MGR_NOT_AVAILABLE, before the segment type is checked.
                    if ((tsh.ControlFlags1 & 8) != 0)
                    {
                        compCode = CommonConstants.MQCC_FAILED;
                        reason = MQC.MQRC_Q_MGR_NOT_AVAILABLE;
                        MQManagedClientException serverCloseChannel = new MQManagedClientException("Server has asked to close channel. CompCode : " + CommonConstants.MQCC_FAILED.ToString() + " Reason : " + MQC.MQRC_Q_MGR_NOT_AVAILABLE.ToString(), CommonConstants.MQCC_FAILED, MQC.MQRC_Q_MGR_NOT_AVAILABLE);
                        TrException(probeId, serverCloseChannel);
                        throw serverCloseChannel;
                    }
                    // Both flags are cleared first, so only a reply that sets moreNegotiation
                    // causes another send.
                    moreNegotiation = false;
                    sendFlow = false;
                    switch (tsh.SegmentType)
                    {
                        // Segment type 5 with bit 2 of ControlFlags1 fails the negotiation;
                        // without that bit it ends the loop as settled.
                        case 5:
                            if ((tsh.ControlFlags1 & 2) != 0)
                            {
                                compCode = CommonConstants.MQCC_FAILED;
                                reason = MQC.MQRC_Q_MGR_NOT_AVAILABLE;
                                MQManagedClientException initialDataNegoFailed = new MQManagedClientException("Initial Data Negotiation failed. CompCode : " + CommonConstants.MQCC_FAILED.ToString() + " Reason : " + MQC.MQRC_Q_MGR_NOT_AVAILABLE.ToString(), CommonConstants.MQCC_FAILED, MQC.MQRC_Q_MGR_NOT_AVAILABLE);
                                TrException(probeId, initialDataNegoFailed);
                                throw initialDataNegoFailed;
                            }
                            break;
                        // Segment type 1 carries the server's MQID. Each field is used only if the
                        // server's level is high enough for the field to exist.
                        case 1:
                            MQID receivedId = new MQID();
                            // If the segment holds nothing past the TSH, the MQID keeps its
                            // constructed defaults and is read as level 0, so none of the level
                            // checks below pass.
                            if (actualLength > tsh.GetLength())
                            {
                                receivedId.ReadStruct(receivedBuffer.Buffer, dataLength);
                            }
                            receivedBuffer.Free();
                            if (receivedId.id.FapLevel >= CommonConstants.MQFAP_PROTOCOL_LEVEL_3)
                            {
                                negotiatedCcsid = receivedId.id.Ccsid;
                            }
                            if (receivedId.id.FapLevel >= CommonConstants.MQFAP_PROTOCOL_LEVEL_4)
                            {
                                negotiatedCD.QMgrName = receivedId.id.QueueManagerName;
                            }
                            // At level 9 or more the server's sharing count replaces the offer; a
                            // count above 0 on a socket not yet multiplexed starts the receive
                            // thread through SetUpAsyncMode.
                            if (receivedId.id.FapLevel >= CommonConstants.MQFAP_PROTOCOL_LEVEL_9)
                            {
                                remoteProcessId = receivedId.id.ProcessIdentifier;
                                negotiatedCD.SharingConversations = receivedId.id.ConvPerSocket;
                                remoteThreadId = receivedId.id.ThreadIdentifier;
                                remoteTraceId = receivedId.id.TraceIdentifier;
                                Array.Copy(receivedId.id.ProductIdentifier, 0, remoteProductId, 0, 12);
                                negotiatedCD.SharingConversations = receivedId.id.ConvPerSocket;
                                conn.sharingConversations = receivedId.id.ConvPerSocket;
                                // After SetUpAsyncMode returns, later ReceiveData calls on this
                                // conversation take segments from the receive thread's queue
                                // instead of reading the socket.
                                if (receivedId.id.ConvPerSocket > 0 && !conn.IsMultiplexingEnabled)
                                {
                                    SetUpAsyncMode();
                                }
                            }
                            else
                            {
                                conn.sharingConversations = 0;
                            }
                            // Bit 2 of ControlFlags1 on a type 1 reply means the server disagreed
                            // with some values. ErrFlags says which ones: some raise an error, and
                            // the others lower this side's offer before the next send.
                            if ((tsh.ControlFlags1 & 2) != 0)
                            {
                                moreNegotiation = true;
                                // Bit 1 and bit 2 in ErrFlags raise errors at once, carrying this
                                // side's CCSID and the reply's encoding respectively.
                                if ((receivedId.id.ErrFlags & 1) != 0)
                                {
                                    throw MQID.ErrorException(240u, ccsid, negotiatedCD.ChannelName.Trim());
                                }
                                if ((receivedId.id.ErrFlags & 2) != 0)
                                {
                                    throw MQID.ErrorException(241u, (uint)tsh.MQEncoding, negotiatedCD.ChannelName.Trim());
                                }

                                // Bits 4, 16 and 128 lower this side's offer to the server's value
                                // and never raise it. For example, with 32758 offered and the
                                // server reporting 16384, the next MQID offers 16384.
                                if ((receivedId.id.ErrFlags & 4) != 0)
                                {
                                    uint serverMaxTrans = receivedId.id.MaxTransmissionSize;
                                    if (maxTransmissionSize > serverMaxTrans)
                                    {
                                        maxTransmissionSize = serverMaxTrans;
                                    }
                                }

                                if ((receivedId.id.ErrFlags & 16) != 0)
                                {
                                    uint serverMaxSize = receivedId.id.MaxMessageSize;
                                    if (maxMessageSize > serverMaxSize)
                                    {
                                        maxMessageSize = serverMaxSize;
                                    }
                                }

                                if ((receivedId.id.ErrFlags & 128) != 0)
                                {
                                    uint serverInterval = receivedId.id.HeartbeatInterval;
                                    if (heartbeatInterval > serverInterval)
                                    {
                                        heartbeatInterval = serverInterval;
                                    }
                                }

                                // IDEFlags bit 4 clears bit 4 of sessFlags and caps the message
                                // length at one transmission minus the TSH. With 32758 agreed and
                                // a 28-byte header, the length would be 32730.
                                if ((receivedId.id.IDEFlags & 4) != 0)
                                {
                                    sessFlags &= ~4;
                                    negotiatedCD.MaxMessageLength = (int)maxTransmissionSize - tsh.GetLength();
                                }

                                // This marks the session so that NegotiateSecurity waits for the
                                // server's replies (see the request flag there).
                                if ((receivedId.id.IDEFlags & 64) != 0)
                                {
                                    sessFlags |= 64;
                                    serverSecurityExit = true;
                                }

                                // Bit 8 makes the server's level the one used. Below level 4 the
                                // heartbeat is dropped to 0, and below level 2 the connection
                                // fails with error 242.
                                if ((receivedId.id.ErrFlags & 8) != 0)
                                {
                                    fapLevel = receivedId.id.FapLevel;
                                    if (fapLevel < CommonConstants.MQFAP_PROTOCOL_LEVEL_4)
                                        heartbeatInterval = 0;
                                    if (fapLevel < 2)
                                    {
                                        throw MQID.ErrorException(242u, receivedId.id.FapLevel, negotiatedCD.ChannelName.Trim());
                                    }
                                }

                                // Unlike the cap on maxMessageSize above, this caps the
                                // definition's MaxMessageLength, and only when the definition
                                // holds a larger value.
                                if ((receivedId.id.ErrFlags & 16) != 0)
                                {
                                    uint maxMsgSize = receivedId.id.MaxMessageSize;
                                    if (negotiatedCD.MaxMessageLength > maxMsgSize)
                                    {
                                        negotiatedCD.MaxMessageLength = (int)maxMsgSize;
                                    }
                                }

                                if ((receivedId.id.ErrFlags & 32) != 0)
                                {
                                    ushort maxMsgsPerBatch = receivedId.id.MaxMessagesPerBatch;
                                    if (maxMessagesPerBatch > maxMsgsPerBatch)
                                    {
                                        maxMessagesPerBatch = maxMsgsPerBatch;
                                    }
                                }

                                // A flagged sequence wrap value is not negotiated; it fails the
                                // connection with error 21 and the server's value.
                                if ((receivedId.id.ErrFlags & 64) != 0)
                                {
                                    throw MQID.ErrorException(21u, receivedId.id.MessageSequenceWrapValue, negotiatedCD.ChannelName.Trim());
                                }

                                if ((receivedId.id.ErrFlags & 64) != 0)
                                {
                                    sessFlags2 &= ~64;
                                }

                                if (receivedId.id.FapLevel >= CommonConstants.MQFAP_PROTOCOL_LEVEL_4)
                                {
                                    if ((receivedId.id.ErrFlags & 128) != 0)
                                    {
                                        uint negotiatedInterval = receivedId.id.HeartbeatInterval;
                                        // The definition's heartbeat follows the server: it is
                                        // raised when the server's value is larger and set to 0
                                        // when the server sends 0. With 300 held and 600 sent it
                                        // becomes 600, while a server value of 200 leaves 300.
                                        if (negotiatedCD.HeartBeatInterval < negotiatedInterval || negotiatedInterval == 0)
                                        {
                                            negotiatedCD.HeartBeatInterval = (int)(negotiatedInterval);
                                        }
                                    }
                                }


                                // Sends again only when this reply asked for renegotiation;
                                // otherwise the loop stops after this pass.
                                sendFlow = moreNegotiation;
                            } /* if data buffer flag was set */

                            break;
                        // Segment type 6 ends the loop, and the increment cancels the decrement
                        // below, so this pass does not use up one of the ten.
                        case 6:
                            moreNegotiation = false;
                            negotiation++;
                            break;
                        // Any other segment type is logged with its value and the channel name,
                        // then fails the connection.
                        default:
                            CommonServices.SetValidInserts();
                            CommonServices.ArithInsert1 = (uint)tsh.SegmentType;
                            CommonServices.CommentInsert1 = negotiatedCD.ChannelName.Trim();
                            FFST(sccsid, "%C", probeId, 1u, 536909060u, 0);
                            throw MQERD.ErrorException(13u, (uint)tsh.SegmentType, negotiatedCD.ChannelName.Trim());
                    } /* switch */

                    // Each pass uses one of the ten passes, whatever the reply said.
                    negotiation--;
                } /* while */

                // The count reaches 0 after ten counted passes, even if the tenth reply settled
                // the values, and the connection then fails with MQRC_Q_MGR_NOT_AVAILABLE.
                if (negotiation == 0)
                {
                    compCode = CommonConstants.MQCC_FAILED;
                    reason = MQC.MQRC_Q_MGR_NOT_AVAILABLE;
                    MQManagedClientException negoFailure = new MQManagedClientException("Negotiation Failed. CompCode : " + CommonConstants.MQCC_FAILED.ToString() + " Reason : " + MQC.MQRC_Q_MGR_NOT_AVAILABLE.ToString(), CommonConstants.MQCC_FAILED, MQC.MQRC_Q_MGR_NOT_AVAILABLE);
                    TrException(probeId, negoFailure);
                    throw negoFailure;
                }

                // When the conversation count held here is positive and option bit 65536 was
                // passed, both this object and the socket are held to one conversation.
                if ((convPerSocket) > 0 && ((connectionOptions & 65536) != 0))
                {
                    convPerSocket = 1;
                    conn.sharingConversations = 1;
                }

                // notOk becomes true only after negotiation completes; the caller treats true as
                // success.
                notOk = true;
                if (conn != null)
                {
                    // Stores the agreed CCSID, encoding, definition and level on the socket;
                    // CreateNegotiatedCD and CopyConnectionProperties read them for later
                    // conversations.
                    conn.ConnectionCcsid = negotiatedCcsid;
                    conn.ConnectionMqEncoding = mqEncoding;
                    conn.ConnectionNegotiatedCD = negotiatedCD;
                    conn.MQFapLevel = (int)fapLevel;
                }
            }
            finally
            {
                TrExit(probeId);
            }

            return notOk;
        }

        /// <summary>
        /// Runs the security negotiation once per new socket and returns true unless it marked the
        /// result failed; most failures are thrown. Each pass of the darnTicky loop sends one
        /// segment and, while darnTicky stays true, reads and handles one reply. With a security
        /// exit, the exit produces the token sent in each pass. Without one, the MQUID of the
        /// current user is sent.
        /// </summary>
        internal bool NegotiateSecurity(out int compCode, out int reason)
        {
            uint probeId = 171u;
            TrEntry(probeId, new object[] { "compCode : out", "reason : out" });

            bool darnTicky = true;
            bool fragmented = false;
            int lastFragLength = 0;
            byte[] lastResponse = null;
            bool lastCompleteFlag = false;
            // Bit 64 of sessFlags, set when the server's IDEFlags carried 64 during
            // InitialiseSession, decides whether replies are awaited.
            bool request = (sessFlags & 64) != 0;
            bool sendFlow = true;
            int tshLength = 0;
            int tokenOffset = 0;
            int tokenLength = 0;
            int totalLength = tsh.GetLength();
            int length = 0;
            IMQCommsBuffer commsBuffer = null;

            MQERD erd = new MQERD();
            int erdLength = erd.GetLength();
            byte[] tokenData = null;

            compCode = MQC.MQCC_OK;
            reason = MQC.MQRC_NONE;

            try
            {
                while (darnTicky)
                {
                    // The exit branch runs whenever a security exit is defined; after the first
                    // pass sendFlow is false.
                    if (exits.securityExitDefined || !sendFlow)
                    {
                        sendFlow = false;
                        if (exits.securityExitDefined)
                        {
                            try
                            {
                                // After a fragmented reply the exit is called with the received
                                // token; otherwise the exit's initial call is made with offsets
                                // reset to 0.
                                if (fragmented)
                                {
                                    fragmented = false;
                                    lastResponse = exits.ProcessSecurity(ref tokenData, ref tokenOffset, ref lastFragLength, ref tokenLength, ref lastCompleteFlag);
                                }
                                else
                                {
                                    lastFragLength = 0;
                                    tokenOffset = 0;
                                    lastResponse = exits.InitSecurity(ref tokenOffset, ref lastFragLength, ref tokenLength, ref lastCompleteFlag);
                                }
                                // A null reply from the exit sends a zero-length token. When the
                                // server does not expect replies, the loop ends at once and
                                // nothing more is sent.
                                if (lastResponse == null)
                                {
                                    lastFragLength = 0;
                                    if (!request)
                                        break;
                                }
                            }
                            catch (MQManagedClientException mce)
                            {
                                // If the exit fails, a segment with an MQERD return code of 23 is
                                // sent before the exit's exception is rethrown. A failure while
                                // sending that segment is only traced, and the exit's codes stay
                                // in compCode and reason.
                                TrException(probeId, mce);
                                compCode = mce.CompCode;
                                reason = mce.Reason;
                                try
                                {
                                    erd.erd.ReturnCode = 23u;
                                    tsh.Initialize(totalLength + erdLength, 5, 58, ccsid);
                                    commsBuffer = conn.commsBufferPool.AllocateBuffer(totalLength + erdLength);
                                    tshLength = tsh.WriteStruct(commsBuffer.Buffer, 0);
                                    tshLength += erd.WriteStruct(commsBuffer.Buffer, tshLength);
                                    length = tshLength;
                                    tshLength = 0;
                                    SendData(commsBuffer.Buffer, tshLength, length, commsBuffer.Capacity);
                                }
                                catch (Exception e)
                                {
                                    TrException(probeId, e);
                                }
                                commsBuffer.Free();
                                commsBuffer = null;
                                throw;
                            }
                        }
                        else
                        {
                            lastFragLength = 0;
                        }

                        // The segment holds the TSH, a 4-byte token length and the token fragment;
                        // with no fragment only the length 0 follows the header.
                        tsh.Initialize(totalLength + 4 + lastFragLength, 6, 48, ccsid);
                        commsBuffer = conn.commsBufferPool.AllocateBuffer(totalLength + 4 + lastFragLength);
                        if (IsMultiplexingEnabled)
                        {
                            tsh.SetConversationId(TSHM_CONVID_PRIMARY);
                            tsh.SetRequestId(MQRcvThread.syncRequestId);
                        }

                        tshLength = tsh.WriteStruct(commsBuffer.Buffer, 0);

                        // The length is written with BitConverter, so it is in this host's byte
                        // order.
                        BitConverter.GetBytes(lastFragLength).CopyTo(commsBuffer.Buffer, tshLength);

                        tshLength += 4;

                        if (lastFragLength != 0 && lastResponse != null)
                        {
                            Buffer.BlockCopy(lastResponse, tokenOffset, commsBuffer.Buffer, tshLength, lastFragLength);
                            tshLength += lastFragLength;
                        }
                    }
                    else
                    {
                        // Without a security exit, each pass sends the current user's MQUID for
                        // the agreed level, and the loop goes on only if the server expects
                        // replies.
                        MQUID id = new MQUID((byte)fapLevel);
                        tsh.Initialize(totalLength + id.GetLength(), 8, 1, ccsid);
                        commsBuffer = conn.commsBufferPool.AllocateBuffer(totalLength + id.GetLength());

                        if (IsMultiplexingEnabled)
                        {
                            tsh.SetConversationId(TSHM_CONVID_PRIMARY);
                            tsh.SetRequestId(MQRcvThread.syncRequestId);
                        }

                        tshLength = tsh.WriteStruct(commsBuffer.Buffer, 0);
                        id.SetCurrentUser();
                        tshLength += id.WriteStruct(commsBuffer.Buffer, tshLength);
                        darnTicky = request;
                    }

                    tokenLength = tshLength;
                    tshLength = 0;
                    // tokenLength is reused here to hold the number of bytes to send.
                    SendData(commsBuffer.Buffer, tshLength, tokenLength, commsBuffer.Capacity);
                    commsBuffer.Free();
                    commsBuffer = null;

                    if (darnTicky)
                    {
                        tshLength = 0;
                        // The reply is copied into tokenData and its pooled buffer freed straight
                        // away, so the exit calls and MQERD parsing below work on the copy.
                        // tshLength is left at the offset just past the TSH.
                        commsBuffer = ReceiveData(ref tsh, ref tshLength, ref tokenLength);
                        tokenData = new byte[tokenLength];
                        Buffer.BlockCopy(commsBuffer.Buffer, 0, tokenData, 0, tokenLength);
                        commsBuffer.Free();
                        switch (tsh.SegmentType)
                        {
                            // Type 6 carries a further token for the exit. The token starts after
                            // the TSH and its 4-byte length; with a 28-byte header and 100 bytes
                            // received, it starts at offset 32 and is 68 bytes long.
                            case 6:
                                fragmented = true;
                                tokenOffset = tshLength + 4;
                                lastFragLength = tokenLength - tsh.GetLength() - 4;
                                tokenLength = tokenData.Length - tsh.GetLength() - 4;
                                break;
                            // Type 5 ends the negotiation. With bit 2 of ControlFlags1, the MQERD
                            // reason is reported, or MQRC_SECURITY_ERROR when the segment holds
                            // only a header. With bit 8, CONNECTION_BROKEN is left in the out
                            // values and an exception is thrown.
                            case 5:
                                if ((tsh.ControlFlags1 & 2) != 0)
                                {
                                    erd = new MQERD();
                                    if (tokenLength > tsh.GetLength())
                                    {
                                        erd.ReadStruct(tokenData, tshLength);
                                        reason = erd.GetReasonCode();
                                    }
                                    else
                                    {
                                        reason = MQC.MQRC_SECURITY_ERROR;
                                    }
                                    compCode = MQC.MQCC_FAILED;
                                    throw erd.ErrorException(cd.ChannelName.Trim());
                                }
                                else if ((tsh.ControlFlags1 & 8) != 0)
                                {
                                    compCode = CommonConstants.MQCC_FAILED;
                                    reason = MQC.MQRC_CONNECTION_BROKEN;
                                }
                                // The thrown exception carries MQRC_UNEXPECTED_ERROR while the out
                                // values keep CONNECTION_BROKEN.
                                if (compCode == CommonConstants.MQCC_FAILED)
                                {
                                    throw new MQManagedClientException(536909059u,
                                                                 (uint)tsh.SegmentType,
                                                                 0,
                                                                 negotiatedCD.ChannelName.Trim(),
                                                                 null, null,
                                                                 MQC.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR);

                                }
                                else if (lastCompleteFlag)
                                {
                                    compCode = CommonConstants.MQCC_FAILED;
                                    reason = MQC.MQRC_SECURITY_ERROR;
                                    throw new MQManagedClientException(536909138u,
                                                                 0,
                                                                 0,
                                                                 negotiatedCD.ChannelName.Trim(),
                                                                 null, null,
                                                                 MQC.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR);

                                }
                                // A clean type 5 reply ends the loop, unless the exit's last call
                                // set lastCompleteFlag, in which case MQRC_SECURITY_ERROR is
                                // raised above.
                                darnTicky = false;
                                break;
                            // Any other segment type is logged with its value and the channel
                            // name, and fails with MQRC_UNEXPECTED_ERROR.
                            default:
                                CommonServices.SetValidInserts();
                                CommonServices.ArithInsert1 = (uint)tsh.SegmentType;
                                CommonServices.CommentInsert1 = negotiatedCD.ChannelName.Trim();
                                FFST(sccsid, "1183", probeId, 1u, 536909060u, 0);
                                compCode = CommonConstants.MQCC_FAILED;
                                reason = MQC.MQRC_UNEXPECTED_ERROR;
                                throw MQERD.ErrorException(13u, (uint)tsh.SegmentType, negotiatedCD.ChannelName.Trim());

                        }


                    }
                    else if (commsBuffer != null && commsBuffer.UseCount > 0)
                    {
                        // When no reply is expected, a buffer still in use is freed here.
                        commsBuffer.Free();
                    }

                } /* while */
            }
            finally
            {
                TrExit(probeId);
            }

            return (compCode != CommonConstants.MQCC_FAILED);
        }

        /// <summary>
        /// Sends the user ID and password to the queue manager and checks its answer. This runs
        /// only at level 8 or more, and only when the connect options carry a non-zero
        /// authentication type. In every other case it returns true without any flow.
        /// </summary>
        internal bool SendConnAuth(MQConnectOptions cno, out int compCode, out int reason)
        {

            uint probeId = 172u;
            TrEntry(probeId, new object[] { cno, "compCode : out", "reason : out" });

            int tshLength = tsh.GetLength();
            /* default length */
            int dataLength = 0;
            int actualLength = 0;
            int securityExitLength = 0;
            int securityExitCredentialLength = 0;
            int securityExitCredentialOffset = 0;
            byte[] securityExitCredentials = null;
            bool addUserIdToSecurityExitCredentials = false;
            IMQCommsBuffer commsBuffer = null;

            compCode = MQC.MQCC_OK;
            reason = MQC.MQRC_NONE;

            try
            {

                if (fapLevel >= CommonConstants.MQFAP_PROTOCOL_LEVEL_8)
                {
                    // A security exit sees the connect options' security parameters first and may
                    // fill the credential values declared above.
                    if (exits.securityExitDefined)
                    {
                        securityExitLength = 0;
                        securityExitCredentialLength = 0;
                        exits.ProcessSecurityParms(cno, ref securityExitCredentials, ref securityExitCredentialLength, ref securityExitLength, ref securityExitCredentialOffset, ref addUserIdToSecurityExitCredentials);
                    }

                    if (cno != null && cno.SecurityParms != null && cno.SecurityParms.AuthenticationType != 0)
                    {
                        // compCode and reason are set to failed before the flow, so an exception
                        // thrown below leaves the caller with MQRC_Q_MGR_NOT_AVAILABLE; they are
                        // reset to OK only on a clean reply.
                        compCode = MQC.MQCC_FAILED;
                        reason = MQC.MQRC_Q_MGR_NOT_AVAILABLE;

                        MQCAUT caut = new MQCAUT();
                        caut.AuthType = cno.SecurityParms.AuthenticationType;
                        caut.UserId = cno.SecurityParms.UserId;
                        caut.Password = cno.SecurityParms.Password;
                        dataLength = tshLength + caut.GetLength();
                        tsh.Initialize(dataLength, 10, 48, ccsid);
                        commsBuffer = conn.commsBufferPool.AllocateBuffer(dataLength);

                        // This flow belongs to the conversation, so it carries ConversationID and
                        // not the primary ID used in the socket-level handshake.
                        if (conn.IsMultiplexingEnabled)
                        {
                            tsh.SetConversationId(ConversationID);
                            tsh.SetRequestId(MQRcvThread.syncRequestId);
                        }

                        tshLength = tsh.WriteStruct(commsBuffer.Buffer, 0);
                        tshLength += caut.WriteStruct(commsBuffer.Buffer, tshLength);

                        actualLength = tshLength;
                        tshLength = 0;
                        SendData(commsBuffer.Buffer, tshLength, actualLength, dataLength);
                        commsBuffer.Free();
                        commsBuffer = null;

                        tshLength = 0;

                        // The reply buffer stays allocated until the finally block frees it, so
                        // the MQERD below can be read from it.
                        commsBuffer = ReceiveData(ref tsh, ref tshLength, ref actualLength);

                        byte type = tsh.SegmentType;

                        switch (type)
                        {
                            case 5:
                                {
                                    // A type 5 reply without bit 2 of ControlFlags1 accepts the
                                    // credentials. With that bit set, the MQERD is parsed (left
                                    // empty if the segment is only a header) and turned into the
                                    // thrown error.
                                    if ((tsh.ControlFlags1 & 2) == 0)
                                    {
                                        compCode = 0;
                                        reason = 0;
                                    }
                                    else
                                    {
                                        MQERD erd = new MQERD();
                                        if (actualLength > tsh.GetLength())
                                        {
                                            erd.ReadStruct(commsBuffer.Buffer, tshLength);
                                        }
                                        throw erd.ErrorException(negotiatedCD.ChannelName.Trim());
                                    }
                                    break;
                                }
                            // Any other segment type is logged with its value and the channel name
                            // and fails the connection.
                            default:
                                CommonServices.SetValidInserts();
                                CommonServices.ArithInsert1 = (uint)tsh.SegmentType;
                                CommonServices.CommentInsert1 = negotiatedCD.ChannelName.Trim();
                                FFST(sccsid, "1324", probeId, 1u, 536909060u, 0);
                                throw MQERD.ErrorException(13u, (uint)tsh.SegmentType, negotiatedCD.ChannelName.Trim());
                        }
                    } /* if (correct auth type) */
                } /* if (correct fap level) */
            }
            finally
            {
                // Frees whichever buffer is still held, whether the method returns normally or
                // throws.
                if (commsBuffer != null)
                    commsBuffer.Free();
                TrExit(probeId);
            }

            return (compCode != CommonConstants.MQCC_FAILED);
        } /* SendConnAuth */



        /// <summary>
        /// Reports whether conversations may share a socket; in the shown code it always returns
        /// true, so InitialiseSession always takes the sharing branch.
        /// </summary>
        internal bool SupportsAsyncMode()
        {

            uint probeId = 173u;
            TrEntry(probeId);

            TrExit(probeId, true);
            return (true);

        } /* MQFAPConnection.SupportsAsyncMode */

        /// <summary>
        /// Switches the socket and this conversation to multiplexing and starts the receive thread
        /// that feeds DeliverData and DeliverExchangeReply.
        /// </summary>
        internal void SetUpAsyncMode()
        {
            uint probeId = 174u;
            TrEntry(probeId);


            try
            {
                // Both flags are set before the thread starts, so segments read by the thread are
                // parsed with the multiplexed header.
                conn.IsMultiplexingEnabled = true;
                isMultiplexingEnabled = true;

                conn.SetUpAsyncMode();

                // The CCSID is given to the receive thread before it starts.
                rcvThread = new MQRcvThread(conn, conn.commsBufferPool, this);
                rcvThread.ccsid = CCSID;
                // A background thread does not keep the process alive after the application's
                // foreground threads end.
                Thread receiveProcessingThread = new Thread(new ThreadStart(rcvThread.Run));
                receiveProcessingThread.IsBackground = true;
                receiveProcessingThread.Start();

                if (rcvThread != null)
                {
                    // The thread is stored on the socket, so CopyConnectionProperties hands the
                    // same thread to later conversations.
                    conn.rcvThread = rcvThread;
                }
            }
            finally
            {
                TrExit(probeId);
            }
        } /* MQFAPConnection.SetUpAsyncMode() */


        /// <summary>
        /// Announces this conversation on a shared socket and waits for the server to accept it. It
        /// returns true only after a type 12 reply without bit 2 of ControlFlags1. An unusable
        /// reply throws MQRC_CONNECTION_ERROR. If the socket is not connected, it returns false and
        /// leaves compCode and reason unchanged.
        /// </summary>
        internal bool SendStartConvFlow(ref int compCode, ref int reason)
        {
            uint probeId = 175u;
            TrEntry(probeId, new object[] { compCode, reason });

            bool notOk = false;

            MQTSH tshS = new MQTSH();
            MQSOCKACT socketAction = new MQSOCKACT();
            bool trace = CommonServices.TraceStatus();
            int length = tshS.GetLength() + socketAction.GetLength();
            int offset = 0;
            int actual = 0;
            IMQCommsBuffer commsBuffer = null;

            try
            {
                // disposerLock keeps this flow from running at the same time as Disconnect or
                // AsyncFailureNotify on this conversation.
                lock (disposerLock)
                {
                    tshS.Initialize(length, 12, 48, ccsid);
                    commsBuffer = conn.commsBufferPool.AllocateBuffer(length);
                    tshS.Id = MQTSH.rfpTSH_C_ID;
                    offset = tshS.WriteStruct(commsBuffer.Buffer, 0);
                    // Action type 1 carries the conversation ID, the sync request ID, the calling
                    // thread's ID and the current traceIdentifier, which is not incremented here.
                    socketAction.ConversationID = conversationID;
                    socketAction.RequestID = MQRcvThread.syncRequestId;
                    socketAction.Type = 1;
                    socketAction.Parm1 = Thread.CurrentThread.ManagedThreadId;
                    socketAction.Parm2 = traceIdentifier;
                    offset += socketAction.WriteStruct(commsBuffer.Buffer, offset);
                    actual = offset;
                    offset = 0;
                    if (trace)
                    {
                        TrAPI(probeId, "__________");
                        TrAPI(probeId, "START CONVERSATION FLOW >>");
                        TrData(probeId, 0, "Name", BitConverter.GetBytes(ConversationID));
                        TrData(probeId, 0, "Buffer", offset, actual, commsBuffer.Buffer);
                        TrAPIOutput(probeId, "CompCode");
                        TrAPIOutput(probeId, "Reason");
                    }
                    // The socket is checked before the send and again before the wait, so a socket
                    // closed in between returns false instead of waiting for a reply.
                    if (conn.IsSocketConnected())
                    {
                        SendData(commsBuffer.Buffer, offset, actual, length);
                        commsBuffer.Free();
                        commsBuffer = null;

                        actual = length;
                        offset = 0;

                        if (conn.IsSocketConnected())
                        {


                            IMQCommsBuffer commsBufferStartConv = ReceiveData(ref tsh, ref offset, ref actual);

                            // The reply is read into the shared tsh field, and the reply buffer is
                            // freed on both outcomes.
                            if (tsh.SegmentType != 12 || (tsh.ControlFlags1 & 2) != 0)
                            {
                                compCode = MQC.MQCC_FAILED;
                                reason = MQC.MQRC_CONNECTION_ERROR;

                                MQManagedClientException mqmce = new MQManagedClientException("Invalid TSH received or error status from server for START_CONV. CompCode : " + CommonConstants.MQCC_FAILED.ToString() + " Reason : " + MQC.MQRC_CONNECTION_ERROR.ToString(), CommonConstants.MQCC_FAILED, MQC.MQRC_CONNECTION_ERROR);
                                if (commsBufferStartConv != null)
                                    commsBufferStartConv.Free();
                                throw mqmce;
                            }

                            if (commsBufferStartConv != null)
                                commsBufferStartConv.Free();

                            notOk = true;

                        } /* if (conn.IsSocketConnected()) */
                    } /* if (conn.IsSocketConnected()) */
                }
            }
            finally
            {
                if (commsBuffer != null)
                {
                    commsBuffer.Free();
                }
                if (trace)
                {
                    TrAPI(probeId, "__________");
                    TrAPI(probeId, "START CONVERSATION FLOW <<");
                    TrData(probeId, 0, "Name", BitConverter.GetBytes(ConversationID));
                    TrAPIOutput(probeId, "CompCode");
                    TrAPIOutput(probeId, "Reason");
                }
                TrExit(probeId);
            }
            return notOk;
        } /* MQFAPConnection.SendStartConvFlow */


        /// <summary>
        /// Tells the server that this conversation is ending; it does not wait for a reply. It
        /// returns true once the segment is sent and false if the socket was no longer connected.
        /// </summary>
        internal bool SendEndConvFlow(MQTSH tshc)
        {
            uint probeId = 176u;
            TrEntry(probeId, new object[] { tshc });

            bool ret = false;

            MQSOCKACT socketAction = new MQSOCKACT();
            bool trace = CommonServices.TraceStatus();
            int length = tshc.GetLength() + socketAction.GetLength();
            int offset = 0;
            int actual = 0;
            IMQCommsBuffer commsBuffer = null;

            try
            {
                lock (disposerLock)
                {
                    tshc.Initialize(length, 12, 48, ccsid);
                    tshc.Id = MQTSH.rfpTSH_C_ID;
                    commsBuffer = conn.commsBufferPool.AllocateBuffer(length);
                    offset = tshc.WriteStruct(commsBuffer.Buffer, 0);
                    socketAction.ConversationID = conversationID;
                    socketAction.RequestID = MQRcvThread.syncRequestId;
                    // Action type 2 with this conversation's ID; the thread and trace parameters
                    // used by the start flow are not set here.
                    socketAction.Type = 2;
                    offset += socketAction.WriteStruct(commsBuffer.Buffer, offset);
                    actual = offset;
                    offset = 0;
                    if (trace)
                    {
                        TrAPI(probeId, "__________");
                        TrAPI(probeId, "END CONVERSATION FLOW >>");
                        TrData(probeId, 0, "Name", BitConverter.GetBytes(ConversationID));
                        TrData(probeId, 0, "Buffer", offset, actual, commsBuffer.Buffer);
                        TrAPIOutput(probeId, "CompCode");
                        TrAPIOutput(probeId, "Reason");
                    }
                    // Returns false without sending when the socket has already gone, so
                    // Disconnect can go on to close it.
                    if (!conn.IsSocketConnected())
                    {
                        return false;
                    }
                    SendData(commsBuffer.Buffer, offset, actual, length);
                    commsBuffer.Free();
                    commsBuffer = null;
                    ret = true;

                }
            }

            finally
            {
                if (trace)
                {
                    TrAPI(probeId, "__________");
                    TrAPI(probeId, "END CONVERSATION FLOW <<");
                    TrData(probeId, 0, "Name", BitConverter.GetBytes(ConversationID));
                    TrAPIOutput(probeId, "CompCode");
                    TrAPIOutput(probeId, "Reason");
                }
                TrExit(probeId, 1);
            }
            return ret;
        } /* MQFAPConnection.SendEndConvFlow */


        /// <summary>
        /// Convenience method for sending data to queue manager (performs exit processing).
        /// </summary>
        /// <param name="bytes">buffer containing the data to be sent</param>
        /// <param name="offset">offset of the data in the buffer</param>
        /// <param name="length">length of the data in the buffer</param>
        /// <param name="maxlength">maximum length of the data in the buffer</param>
        /// <returns>number of bytes sent</returns>
        internal int SendData(byte[] bytes, int offset, int length, int maxlength)
        {
            uint probeId = 177u;
            TrEntry(probeId, new object[] { bytes, offset, length, maxlength });

            int bytesSent = 0;

            byte[] sentBytes = null;
            try
            {
                // Send exits run only after InitialFlows has set exitsActive. They may swap the
                // array, offset and length, and whatever they return is what reaches the socket.
                if (exitsActive && exits != null && exits.sendExitDefined)
                {
                    sentBytes = exits.ProcessSendExits(ref bytes, ref offset, ref length, ref maxlength);
                }
                else
                {
                    sentBytes = bytes;
                }

                bytesSent = conn.SendData(sentBytes, offset, length);
                sentBytes = null;
            }

            finally
            {
                TrExit(probeId);
            }
            return bytesSent;
        }

        /// <summary>
        /// Convenience method for receiving data from the queue manager.
        /// </summary>
        /// <param name="tsh">TSH to initialise</param>
        /// <param name="offset">initial offset into the receive buffer</param>
        /// <param name="length">length of buffer</param>
        /// <returns>receive buffer</returns>
        internal IMQCommsBuffer ReceiveData(ref MQTSH tsh, ref int offset, ref int length)
        {
            uint probeId = 178u;

            TrEntry(probeId, new object[] { tsh, offset, length });
            IMQCommsBuffer commsBuffer = null;
            byte[] bytes = null;
            try
            {
                while (true)
                {

                    // With multiplexing and a receive thread, the next segment comes from the
                    // queue that DeliverData fills; otherwise this call reads the socket itself
                    // into a pooled buffer.
                    if (IsMultiplexingEnabled && rcvThread != null)
                    {
                        try
                        {
                            lock (waitForTSH)
                            {
                                // The loop guards against waking without data.
                                // AsyncFailureNotifyAll sets dataAvailable with nothing queued;
                                // indexing the empty list then throws, and the catch below turns
                                // that into MQRC_CONNECTION_ERROR. Because the flag stays set,
                                // later waiters fail the same way.
                                while (!dataAvailable)
                                {
                                    Monitor.Wait(waitForTSH);
                                }

                                if (asyncTSHes != null)
                                {
                                    // Segments are taken under the lock in the order DeliverData
                                    // queued them. The flag is cleared only when the queue is
                                    // empty, so later waiters do not block while data is still
                                    // waiting.
                                    commsBuffer = (IMQCommsBuffer)asyncTSHes[0];
                                    asyncTSHes.RemoveAt(0);
                                    if (asyncTSHes.Count == 0)
                                    {
                                        dataAvailable = false;
                                    }
                                    bytes = commsBuffer.Buffer;
                                    offset = 0;
                                    length = bytes.Length;
                                }
                                else
                                {
                                    throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_HOST_NOT_AVAILABLE);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any failure while waiting, including the one a failure notification
                            // causes, becomes MQRC_CONNECTION_ERROR with the cause attached.
                            TrException(probeId, ex, 1);
                            throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_CONNECTION_ERROR, ex);
                        }

                    }
                    else
                    {
                        try
                        {
                            // The buffer is sized to one transmission, so a segment up to the
                            // agreed size fits; with multiplexing on, that size is a multiple of
                            // 4.
                            length = (int)MaxTransmissionSize;
                            commsBuffer = conn.commsBufferPool.AllocateBuffer(length);
                            bytes = commsBuffer.Buffer;
                            conn.ReceiveData(ref bytes, ref offset, ref length);

                        }
                        catch (MQException)
                        {
                            throw;
                        }
                        catch (SocketException se)
                        {
                            TrException(probeId, se);
                            throw new MQException(CommonConstants.MQCC_FAILED, MQC.MQRC_CONNECTION_BROKEN, se);
                        }
                        catch (Exception e)
                        {
                            TrException(probeId, e, 2);
                            throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR, e);
                        }
                    }

                    int dataLength = bytes.Length;
                    if (exitsActive && exits != null && exits.receiveExitDefined)
                    {

                        // Receive exits run one buffer at a time on this conversation; the
                        // buffer's data position and length are updated in the finally block even
                        // when an exit throws.
                        RequestLockOnExitCall(commsBuffer);

                        try
                        {
                            try
                            {
                                commsBuffer.Buffer = exits.ProcessReceiveExits(ref bytes, ref offset, ref length, ref dataLength);
                            }
                            catch (Exception e)
                            {
                                TrException(probeId, e, 3);
                                throw;
                            }
                        }
                        finally
                        {

                            TrData(probeId, 0, "Name", commsBuffer.Buffer);
                            commsBuffer.DataPosition = offset;
                            commsBuffer.DataAvailable = length;

                            ReleaseLockOnExitCall(commsBuffer);
                        }

                    }

                    // The TSH start is kept so that an echoed segment can be rewritten in place;
                    // after ReadStruct, offset points just past the TSH, where callers read the
                    // payload.
                    int tshOffset = offset;
                    offset = tsh.ReadStruct(commsBuffer.Buffer, offset);

                    // Data whose TSH fails CheckTSH is not trusted further and fails the
                    // connection with MQRC_CONNECTION_ERROR.
                    if (!tsh.CheckTSH(tsh.Id))
                    {
                        throw new MQManagedClientException("Invalid/Bad Data received from QueueManager.", CommonConstants.MQCC_FAILED, MQC.MQRC_CONNECTION_ERROR);

                    }
                    else
                        if (tsh.SegmentType == 9)
                        {
                            // Segment type 9 is not returned to the caller. It is sent back with
                            // bit 1 of ControlFlags1 cleared, and the loop waits for the next
                            // segment. Any other type ends the loop.
                            tsh.ControlFlags1 = (byte)(tsh.ControlFlags1 & ~1);
                            tsh.WriteStruct(commsBuffer.Buffer, tshOffset);
                            SendData(commsBuffer.Buffer, tshOffset, length, dataLength);
                        }
                        else
                        {
                            break;
                        }
                }
            }
            finally
            {
                TrExit(probeId);
            }
            return commsBuffer;
        } /* ReceiveData */


        /// <summary>
        /// Save this tsh so that we can block connection level access when we make receive exit call.
        /// </summary>
        /// <param name="tsh"></param>
        internal void RequestLockOnExitCall(IMQCommsBuffer tsh)
        {
            uint probeId = 179u;
            TrEntry(probeId, new object[] { tsh });

            // Blocks while another buffer is in the receive exits; the Pulse in
            // ReleaseLockOnExitCall wakes one waiter, which rechecks the field.
            lock (recvExitLocking)
            {
                // Only one fapconnection at a time can call receive exits
                while (recvExitTSH != null)
                {
                    Monitor.Wait(recvExitLocking);
                }
                recvExitTSH = tsh;
            }
            TrExit(probeId);
        }

        /// <summary>
        /// Once exit has been  called remove tsh from temporary class variable.
        /// </summary>
        /// <param name="tsh"></param>
        internal void ReleaseLockOnExitCall(IMQCommsBuffer tsh)
        {
            uint probeId = 180u;
            TrEntry(probeId, new object[] { tsh });
            lock (recvExitLocking)
            {
                // Only the buffer that took the lock releases it; a call with any other buffer
                // leaves the field unchanged and wakes nobody.
                if (tsh.Equals(recvExitTSH))
                {
                    recvExitTSH = null;
                    Monitor.Pulse(recvExitLocking);
                }
            }
            TrExit(probeId);
        }


        /// <summary>
        /// This method is invoked by the receive thread to pass received TSHs to fapconnection
        /// </summary>
        /// <param name="rcvTSH"></param>
        internal void DeliverData(IMQCommsBuffer rcvTSH)
        {
            uint probeId = 182u;
            TrEntry(probeId, new object[] { rcvTSH });
            try
            {
                lock (waitForTSH)
                {
                    // Buffers are appended, so ReceiveData takes them in the order the receive
                    // thread delivered them. Pulse wakes one waiting reader.
                    asyncTSHes.Add(rcvTSH);
                    dataAvailable = true;
                    Monitor.Pulse(waitForTSH);
                }
            }
            finally
            {
                TrExit(probeId);
            }
        }


        /// <summary>
        /// This method is used only by the comms receive thread. 
        /// </summary>
        /// <param name="requestID"></param>
        /// <param name="buffer"></param>
        internal void DeliverExchangeReply(int requestID, IMQCommsBuffer buffer)
        {
            uint probeId = 183u;
            TrEntry(probeId, new object[] { requestID, buffer });
            try
            {
                int offset = 0;
                int length = buffer.Buffer.Length;
                // The reply is kept in a copy of the array, and the receive exits also run on that
                // copy.
                byte[] bytes = (byte[])buffer.Buffer.Clone();
                int dataLength = bytes.Length;

                // The buffer is returned to the pool before the exits run, so the reply is kept
                // in the copy of its array taken above.
                if (buffer != null)
                {
                    buffer.Free();
                }

                // process the exit chain (whether we have async consumers going or not)
                if (exitsActive && exits != null && exits.receiveExitDefined)
                {

                    RequestLockOnExitCall(buffer);
                    try
                    {
                        try
                        {
                            //Replies are not passed to application, thus buffer can be thrown away at end of exit
                            exits.ProcessReceiveExits(ref bytes, ref offset, ref length, ref dataLength);
                        }
                        catch (Exception xe2)
                        {
                            TrException(probeId, xe2);
                            throw;
                        }
                    }
                    finally
                    {
                        ReleaseLockOnExitCall(buffer);
                    }
                }

                // The list is searched by request ID under requestEntryLock, so ExchangeData
                // cannot unlink the entry during the search.
                lock (requestEntryLock)
                {
                    MQRequestEntry entry = exchangeRequests;
                    while (entry != null && entry.RequestID != requestID)
                    {
                        entry = entry.Next;
                    }
                    // A reply with no matching request is logged and traced but not thrown, and
                    // the reply is dropped.
                    if (entry == null)
                    {
                        CommonServices.SetValidInserts();
                        CommonServices.ArithInsert1 = 1u;
                        CommonServices.CommentInsert1 = NegotiatedChannel.ChannelName.Trim();
                        FFST(sccsid, "1914", probeId, 1u, 536908307u, 0);
                        TrException(probeId, new MQManagedClientException("No request with id : " + requestID.ToString() + " found!", CommonConstants.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR));
                    }
                    else
                    {
                        // Reply is set and the waiter pulsed under the entry's own lock, the lock
                        // ExchangeData holds while it checks Reply and waits. A reply that arrives
                        // before the wait starts is seen by the check and is not lost.
                        lock (entry)
                        {
                            entry.Reply = bytes;
                            Monitor.Pulse(entry);
                        }
                    }

                } /* lock */
            }
            finally
            {
                TrExit(probeId);
            }
        } /* DeliverExchangeReply */


        /// <summary>
        /// Used by the ProxyQueue to send a request and wait for the reply with a given request id.
        /// </summary>
        /// <param name="bytes"> buffer containing the data to be sent (the request id is inserted in here)</param>
        /// <param name="offset">offset of the data in the buffer</param>
        /// <param name="length">length of the data in the buffer</param>
        /// <param name="maxlength">maximum length of the data in the buffer</param>
        /// <param name="tsh">TSH filled in from the reply</param>
        internal void ExchangeData(byte[] bytes, int offset, int length, int maxlength, ref MQTSH tsh)
        {
            uint probeId = 184u;
            TrEntry(probeId, new object[] { bytes, offset, length, maxlength, tsh });

            try
            {
                // A conversation already marked disconnected fails at once with
                // MQRC_CONNECTION_BROKEN, after raising that reason to any registered async
                // consumer.
                if (!connected)
                {
                    if (manHconn.AsyncConsume != null)
                    {
                        manHconn.AsyncConsume.RaiseEvent(manHconn, MQC.MQRC_CONNECTION_BROKEN);
                    }
                    throwNewMQException(MQC.MQCC_FAILED, MQC.MQRC_CONNECTION_BROKEN);
                }

                // Create an exchange request entry.
                MQRequestEntry request = AllocateRequestEntry();

                // Set the request id in the TSH: the position of the request id field
                // in the TSH structure is known, so it is written directly into the buffer.
                byte[] reqid = BitConverter.GetBytes(IPAddress.NetworkToHostOrder(request.RequestID));
                // The ID is written at bytes 12 to 15 of the array whatever offset holds, so the
                // TSH must start at index 0. NetworkToHostOrder with GetBytes puts the most
                // significant byte first on either host byte order: ID 5 becomes 00 00 00 05.
                for (int i = 12; i < 16; i++)
                {
                    bytes[i] = reqid[i - 12];
                }

                // ok - send the buffer now
                SendData(bytes, offset, length, maxlength);
                bytes = null;

                // The request entry is linked into the list before the send, so a fast reply can
                // already find it.
                lock (request)
                {
                    try
                    {
                        if (request.Reply == null)
                        {
                            // Waits at most 120000 milliseconds, two minutes, for
                            // DeliverExchangeReply to pulse the entry.
                            Monitor.Wait(request, 120000);
                        }
                        // A null Reply after the wait means the timeout ran out. The timeout
                        // exception thrown here is caught by the catch below, so the caller always
                        // sees the waiting-interrupted exception.
                        if (request.Reply == null)
                        {
                            CommonServices.SetValidInserts();
                            CommonServices.ArithInsert1 = 1u;
                            CommonServices.CommentInsert1 = NegotiatedChannel.ChannelName.Trim();
                            FFST(sccsid, "%C", probeId, 1u, 536908307u, 0);

                            MQManagedClientException timeoutOnExchange = new MQManagedClientException("No Response from Server for the Synchronous Exchange request from ProxyQueue", CommonConstants.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR);
                            TrException(probeId, timeoutOnExchange);
                            throw timeoutOnExchange;
                        }
                    }
                    catch (Exception e)
                    {
                        TrException(probeId, e);
                        CommonServices.SetValidInserts();
                        CommonServices.ArithInsert1 = 1u;
                        CommonServices.CommentInsert1 = NegotiatedChannel.ChannelName.Trim();
                        FFST(sccsid,  /* file name */
                         "%C",         /* format string */
                         probeId,      /* probe ID */
                         1u,           /* insert count */
                         536908307u,   /* reason code */
                         0);

                        MQManagedClientException interruptedWhileWaiting = new MQManagedClientException("Interrupted while waiting for exchange reply", CommonConstants.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR);
                        TrException(probeId, interruptedWhileWaiting);
                        throw interruptedWhileWaiting;

                    }
                }

                // OK - reply arrived!
                bytes = request.Reply;
                // The reply TSH is read from the start of the reply array; the caller reads the
                // rest of the reply through the tsh it passed by reference.
                tsh.Initialize(bytes.Length, 0, 0, 0);
                tsh.ReadStruct(bytes, 0);
                bytes = null;

                // The entry is unlinked only after a reply; when the wait fails with an exception,
                // this call is not reached.
                ReleaseRequestEntry(request);
            }
            finally
            {
                TrExit(probeId);
            }
        } /* ExchangeData */


        /// <summary>
        /// Get an exchange request entry from either the cache, or create a new one.
        /// </summary>
        /// <returns>an entry</returns>
        private MQRequestEntry AllocateRequestEntry()
        {
            uint probeId = 185u;
            TrEntry(probeId);

            MQRequestEntry entry = null;

            try
            {
                lock (requestEntryLock)
                {
                    // The cached entry is reused with Reply cleared, so an old reply cannot
                    // satisfy a new wait.
                    if (cachedExchangeRequest != null)
                    {
                        entry = cachedExchangeRequest;
                        cachedExchangeRequest = null;
                        entry.Reply = null;
                    }
                    else
                    {
                        entry = new MQRequestEntry();
                    }

                    // Work out what the new request id will be!
                    int requestID = 3;
                    // The new ID is 2 above the largest ID in use, starting from 3; for example,
                    // with 3 and 7 outstanding the next is 9, and with none it is 3. Since every
                    // ID starts at 3 and steps by 2, all IDs are odd.
                    for (MQRequestEntry searchEntry = exchangeRequests; searchEntry != null; searchEntry = searchEntry.Next)
                    {
                        if (searchEntry.RequestID >= requestID)
                        {
                            requestID = searchEntry.RequestID + 2;
                        }
                    }

                    entry.RequestID = requestID;
                    // The new entry becomes the head of the list, before any older requests.
                    if (exchangeRequests != null)
                    {
                        exchangeRequests.Previous = entry;
                    }
                    entry.Next = exchangeRequests;
                    entry.Previous = null;
                    exchangeRequests = entry;
                }
            }
            finally
            {
                TrExit(probeId);
            }
            return entry;
        }

        /// <summary>
        /// Put the exchange request back in the cache (or throw it away if we have something in the cache already)
        /// </summary>
        /// <param name="entry">request to put back</param>
        private void ReleaseRequestEntry(MQRequestEntry entry)
        {
            uint probeId = 186u;
            TrEntry(probeId, new object[] { entry });

            try
            {

                // Put the request back in the cache at the end of this Exchange
                lock (requestEntryLock)
                {
                    // Unlinks the entry whether it is at the head, in the middle or at the end of
                    // the list.
                    MQRequestEntry previous = entry.Previous;
                    MQRequestEntry next = entry.Next;
                    if (previous == null)
                    {
                        exchangeRequests = next;
                    }
                    else
                    {
                        previous.Next = next;
                    }
                    if (next != null)
                    {
                        next.Previous = previous;
                    }
                    // Only one spare entry is kept; if the cache is already full, the entry is
                    // left for the garbage collector.
                    if (cachedExchangeRequest == null)
                    {
                        cachedExchangeRequest = entry;
                    }
                }
            }
            finally
            {
                TrExit(probeId);
            }
        }


        /// <summary>
        /// Ends this conversation. It sends the end-conversation flow on a multiplexed socket,
        /// removes the conversation from the socket's list, and closes the socket when no
        /// conversations remain. The exits are then ended. The asyncFailure, if any, is only
        /// traced.
        /// </summary>
        internal void Disconnect()
        {

            uint probeId = 187u;
            TrEntry(probeId);

            MQTSH tshc = new MQTSH();

            try
            {
                if (asyncFailure != null)
                {
                    TrText(probeId, "Issuing DISCONNECT on this connection for following reason:" + asyncFailure.ToString());
                    if (asyncFailure is MQException)
                    {
                        TrText(probeId, "CompCode = " + ((MQException)asyncFailure).CompCode + " Reason = " + ((MQException)asyncFailure).Reason);
                    }

                }
                else
                {
                    TrText(probeId, "There's no asyncfailure occured so far on this connection.");
                }

                // Takes disposerLock first and then the socket's lock; SendEndConvFlow takes
                // disposerLock again on the same thread, which Monitor locks allow.
                lock (disposerLock)
                {
                    if (IsMultiplexingEnabled && conn.IsSocketConnected()) {
                       SendEndConvFlow(tshc);
                    }

                    lock (conn)
                    {
                        conn.RemoveFapConnectionFromList(this);

                        TrText(probeId,"conn.IsSocketConnected = " + conn.IsSocketConnected() + "conn.CurrentConversations = " + conn.CurrentConversations);
                        // The socket is closed only when this was its last conversation; other
                        // conversations keep it open.
                        if (conn.CurrentConversations == 0)
                        {
                            Close(tshc);
                        }

                        // connected becomes false whether or not the socket was closed, so
                        // ExchangeData rejects later requests on this conversation.
                        connected = false;
                        if (exits != null)
                        {
                            exits.TermExits();
                        }

                    } /* lock (conn) */

                } // lock disposer

            }
            finally
            {
                TrExit(probeId);
            }
        } /* Disconnect */


        /// <summary>
        /// Closes the socket. Without multiplexing, a header-only segment is sent to the queue
        /// manager first; with multiplexing the end-conversation flow has already been sent by
        /// Disconnect, so only the socket is closed.
        /// </summary>
        internal void Close(MQTSH tshc)
        {

            uint probeId = 188u;
            TrEntry(probeId, new object[] { tshc });
            IMQCommsBuffer commsBuffer;
            int actualLength;
            int offset;
            int tshLength;
            try
            {
                // Send a CLOSE request to the queue manager
                if (!IsMultiplexingEnabled)
                {
                    tshc.Initialize(tshc.GetLength(), 5, 56, ccsid);
                    commsBuffer = conn.commsBufferPool.AllocateBuffer(tshc.GetLength());
                    offset = tshc.WriteStruct(commsBuffer.Buffer, 0);
                    tshLength = offset;
                    actualLength = offset;
                    offset = 0;
                    SendData(commsBuffer.Buffer, offset, actualLength, tshLength);
                    commsBuffer.Free();

                    commsBuffer = null;
                }

                // Finally shut down the network connection
                conn.CloseSocket();
            }
            finally
            {
                TrExit(probeId);
            }
        } /* MQFAPConnection.Close */


        /// <summary>
        /// Accessor method for the connected variable. 
        /// </summary>
        /// <returns>connected</returns>
        internal bool IsConnected()
        {
            uint probeId = 189u;
            TrEntry(probeId);
            TrExit(probeId, connected);
            return connected;
        }


        /// <summary>
        ///  Accessor method for the ccsid variable. 
        /// </summary>
        internal ushort CCSID
        {
            get
            {
                return ccsid;
            }
        }

        /// <summary>
        /// Accessor method for the cd variable.
        /// </summary>
        internal MQChannelDefinition ClientChannel
        {
            get
            {
                return cd;
            }
            set
            {
                cd = value;
            }
        }

        /// <summary>
        /// Accessor method for the negotiatedCD variable.
        /// </summary>
        internal MQChannelDefinition NegotiatedChannel
        {
            get
            {
                return negotiatedCD;
            }
            set
            {
                negotiatedCD = value;
            }
        }

        /// <summary>
        /// Accessor method for the conversationID variable.
        /// </summary>
        internal int ConversationID
        {
            get
            {
                return conversationID;
            }

            set
            {
                conversationID = value;
            }
        }

        internal MQRcvThread RcvThread
        {
            get { return rcvThread; }
            set { rcvThread = value; }
        }

        internal ArrayList AsyncTSHes
        {
            get { return asyncTSHes; }
        }

        internal uint MaxTransmissionSize
        {
            get
            {
                // With multiplexing the size is rounded down to a multiple of 4 by clearing the
                // two low bits: 32758 becomes 32756. Without multiplexing the value is returned
                // unchanged.
                if (IsMultiplexingEnabled)
                {
                    return (uint)(maxTransmissionSize & 0xFFFFFFFCu);
                }
                else
                {
                    return maxTransmissionSize;
                }
            }
        }

        internal uint MaxMessageSize
        {
            get { return maxMessageSize; }
        }

        internal int SessFlags2
        {
            get { return sessFlags2; }
        }

        internal int FapLevel
        {
            get { return fapLevel; }
            set { fapLevel = value; }
        }

        internal bool ServerSecurityExit
        {
            get { return serverSecurityExit; }
        }

        internal MQProxyQueueManager ProxyQueueManager
        {
            get { return proxyQueueManager; }
        }

        internal bool IsMultiplexingEnabled
        {
            get { return isMultiplexingEnabled; }
        }

        /// <summary>
        /// This and the next two properties read and write the socket's fields, so all
        /// conversations on one socket share them.
        /// </summary>
        internal int Platform
        {
            get { return conn.platform; }
            set { conn.platform = value; }
        }

        internal int CMDLevel
        {
            get { return conn.cmdLevel; }
            set { conn.cmdLevel = value; }
        }

        internal string QMID
        {
            get { return conn.qmid; }
            set { conn.qmid = value; }
        }

        internal int GlobalMessageIndex
        {
            get { return globalMessageIndex; }
            set { globalMessageIndex = value; }
        }

        public MQClientCfg Cfg
        {
            get { return cfg; }
        }

        public Nmqi.ManagedHconn ManHconn
        {
            get { return manHconn; }
            set { manHconn = value; }
        }

        public MQFAP Mqfap
        {
            get{return mqfap;}
            set{mqfap = value;}
        }

        internal static int TSHC_CONVID = 0;

        /// <summary>
        /// Conversation ID put on the socket-level handshake segments (ID exchange and security
        /// negotiation) when multiplexing is on.
        /// </summary>
        internal static int TSHM_CONVID_PRIMARY = 1;

        /// <summary>
        /// Shared by all instances; InitialiseSession increments it once per MQID sent, and the
        /// start-conversation flow sends its current value.
        /// </summary>
        private static int traceIdentifier = 1;

        /// <summary>
        /// Handles a failure or quiesce reported from the socket and passes it to every
        /// conversation on the socket. The cause is turned into an MQException, state flags are
        /// set, and waiting readers and proxy-queue getters are woken. Unless quiescing is true,
        /// each conversation is unlisted and the socket closed.
        /// </summary>
        internal void AsyncFailureNotify(System.Exception ex, bool quiescing)
        {

            uint probeId = 190u;
            TrEntry(probeId, new object[] { ex, quiescing });
            MQException ex2 = null;
            try
            {
                //Trace the exception and convert it to MQException:

                if (ex is MQException)
                {
                    // Only SocketException maps to CONNECTION_BROKEN among causes that are not
                    // already MQException or NmqiException; any other cause becomes
                    // MQRC_UNEXPECTED_ERROR.
                    ex2 = (MQException)ex;

                }
                else if (ex is NmqiException)
                {
                    ex2 = new MQException(((NmqiException)ex).CompCode, ((NmqiException)ex).Reason);

                }
                else if (ex is SocketException)
                {

                    ex2 = new MQException(MQC.MQCC_FAILED, MQC.MQRC_CONNECTION_BROKEN, ex);

                }
                else
                {

                    ex2 = new MQException(MQC.MQCC_FAILED, MQC.MQRC_UNEXPECTED_ERROR, ex);
                }

                TrText("Tracing out exception ready for notification:");
                TrException(probeId, ex2);
                ArrayList conns = null;
                MQFAPConnection fc = null;					


                // Holding disposerLock keeps this from running at the same time as Disconnect or
                // the start and end flows on this conversation.
                lock (disposerLock) {

                    // Only a quiescing or broken reason marks this conversation's handle; other
                    // reasons leave its flags as they were.
                    if (ex2.Reason == MQC.MQRC_CONNECTION_QUIESCING)             
                    {
                        if (manHconn != null)
                            manHconn.AsyncFlags |= ManagedHconn.CONN_QUIESCING;
                    }
                    else if (ex2.Reason == MQC.MQRC_CONNECTION_BROKEN)             
                    {
                        if (manHconn != null)
                            manHconn.AsyncFlags |= ManagedHconn.CONN_BROKEN;
                    }

                    // Find all FapConnections attached to the connection,
                    // with a clone of the _fapConnections list.
                    // This is to avoid modification of _fapConnections list while this thread is 
                    // using it. 

                    // First set conversation level fields.
                    // Requestor will be able to detect the failure.
                    lock (waitForTSH)
                    {
                        // Setting dataAvailable with an empty queue makes a waiting ReceiveData
                        // fail straight away with MQRC_CONNECTION_ERROR.
                        asyncFailure = ex2;
                        dataAvailable = true;
                        Monitor.PulseAll(waitForTSH);
                    }

                    if( conn != null && conn._fapConnectionsTable != null && conn._fapConnectionsTable.Count > 0)
                    {
                        lock( conn._fapConnectionsTable.SyncRoot)
                        {
                            if( conn != null)
                            {
                                // Works on a copy of the table's values, taken under the table's
                                // SyncRoot, and goes through it in reverse of the table's
                                // enumeration order.
                                conns =  new ArrayList(conn._fapConnectionsTable.Values);
                            }
                            conns.Reverse();
                            // For each fapConnection in the list. ( Usually 1 )
                            while (conns.Count != 0)
                            {
                                TrText("Disconnecting FapConnections Count:" + conns.Count);
                                fc = (MQFAPConnection)conns[0];

                                if (fc != null)
                                {
                                    // Set the state to quiescing on fapconnections manhconn.
                                    if (fc.ManHconn != null)
                                    {
                                        // Every listed conversation's handle is marked quiescing,
                                        // whether the cause was a quiesce or a broken connection.
                                        fc.ManHconn.AsyncFlags |= ManagedHconn.CONN_QUIESCING;
                                        fc.asyncFailure = ex2;

                                        // Raise an event - if the user has registered for one here
                                        MQAsyncConsume consumer = fc.ManHconn.AsyncConsume;
                                        // Consumers get MQRC_CONNECTION_BROKEN only when that was
                                        // the cause; every other cause is reported to them as
                                        // MQRC_CONNECTION_QUIESCING.
                                        int reason = MQC.MQRC_CONNECTION_QUIESCING;
                                        if (ex2.Reason == MQC.MQRC_CONNECTION_BROKEN)
                                        {
                                            reason = MQC.MQRC_CONNECTION_BROKEN;
                                        }
                                        if (consumer != null)
                                        {
                                            TrText("Raising event");
                                            consumer.RaiseEvent(fc.ManHconn, reason);
                                        }
                                    }

                                    // Wakes the conversation's readers so that they fail instead
                                    // of waiting for data that will not come.
                                    fc.AsyncFailureNotifyAll(ex2);

                                    // trigger getWait on proxyQueue
                                    if(fc.mqfap!= null)
                                    {
                                        if(fc.mqfap.ProxyQueueList != null)
                                        {
                                            // The proxy queues are copied before the lock is
                                            // taken; a SynchronizationLockException from one queue
                                            // is traced and the next queue is still released.
                                            ArrayList list = new ArrayList(fc.mqfap.ProxyQueueList.Values);
                                            lock (fc.mqfap.ProxyQueueList.SyncRoot)
                                            {
                                                foreach (MQProxyQueue pq in list)
                                                {
                                                    try {
                                                        pq.ReleaseWaitingGetters();
                                                    }
                                                    catch (SynchronizationLockException e) {
                                                        TrException(probeId, e);
                                                    }
                                                }
                                            } //lock proxy Q's list
                                        }
                                    }

                                    // When quiescing is false, each conversation is unlisted and
                                    // marked disconnected, and after the loop a still-connected
                                    // socket is closed. When quiescing is true, conversations stay
                                    // listed and the socket stays open.
                                    if (!quiescing)
                                    {
                                        Disconnect(fc);
                                    }

                                }

                                // Disconnect all fap connections in the list, even if this one
                                // has gone wrong, then proceed to the others.
                                conns.RemoveAt(0);


                            }// End of while

                            // Close down the socket, unless the Queue Manager is quiescing
                            if (!quiescing && conn.IsSocketConnected())
                                conn.CloseSocket();
                        }// lock _fapConnections
                    }// if _fapConnections != null
                } // End of lock
            }
            finally
            {
                TrExit(probeId);
            }

        } /* AsyncFailureNotify */


        /// <summary>
        /// Removes the given conversation from the socket's list and marks it disconnected. When
        /// the list becomes empty, the receive thread is told the socket is disconnecting. No flow
        /// is sent, and the socket is not closed here.
        /// </summary>
        internal void Disconnect(MQFAPConnection fapConnection)
        {
            uint probeId = 191u;

            TrEntry(probeId, new object[] { fapConnection });
            try
            {
                TrText("Disconnect(MQFAPConnection fapConnection)" + fapConnection.ConversationID);
                lock (conn)
                {
                    if (conn != null)
                    {
                        conn.RemoveFapConnectionFromList(fapConnection);
                        // The receive thread is told to stop once no conversations are left on the
                        // socket.
                        if(conn._fapConnectionsTable.Count <1 )
                        {
                           rcvThread.SetDisconnecting();
                        }

                        // Clears connected on the given conversation, not on this object, so its
                        // later ExchangeData calls fail with MQRC_CONNECTION_BROKEN.
                        fapConnection.connected = false;
                    }
                }
            }
            finally
            {
                TrText("Exiting from Disconnect(MQFAPConnection fapConnection)" + fapConnection.ConversationID);
                TrExit(probeId);
            }

        } /* Disconnect */


        /// <summary>
        /// Records the failure on this conversation and wakes all its waiting readers. ReceiveData
        /// then finds no queued segment and throws, so each waiter learns of the failure.
        /// </summary>
        internal void AsyncFailureNotifyAll(System.Exception ex)
        {
            uint probeId = 192u;
            TrEntry(probeId, new object[] { ex });

            try
            {

                lock (waitForTSH)
                {
                    // Set fields indicating that data is available, but sent an exception indicating the error was async
                    // so the requestor thread is notified.
                    asyncFailure = ex;
                    dataAvailable = true;
                    Monitor.PulseAll(waitForTSH);
                }
            }
            finally
            {
                TrExit(probeId);
            }
        } /* AsyncFailureNotifyAll */



        /// <summary>
        /// Inform all active FAPConnections that the Queue Manager is Quiescing.
        /// Event consumers are notified with a connection quiescing event, and
        /// anyone within a receive call is unblocked. Outstanding syncpoints can
        /// still complete successfully, and the Queue Manager is responsible for 
        /// closing the connection at the correct time.
        /// </summary>
        public void QmQuiescing()
        {
            // Unlike AsyncFailureNotify, this neither disconnects conversations nor closes the
            // socket.
            uint probeId = 961u;
            TrEntry(probeId);

            IEnumerator conns;
            // The socket's conversation table is walked under its SyncRoot; an empty or null table
            // leaves conns null and the loop does nothing.
            lock (conn.FapConnections.SyncRoot)
            {
                conns = null;
                if (conn.FapConnections != null && conn.FapConnections.Count > 0)
                {
                    conns = conn.FapConnections.Values.GetEnumerator();
                }

                while (conns != null && conns.MoveNext())
                {
                    // Each conversation on the socket is marked quiescing, its consumer is told,
                    // and its blocked proxy-queue getters are released.
                    MQFAPConnection fc = (MQFAPConnection)conns.Current;

                    // Set state to quiescing on fapconnections manhconn.
                    fc.ManHconn.AsyncFlags |= ManagedHconn.CONN_QUIESCING;

                    // Raise an event - if the user has registered for one here
                    MQAsyncConsume consumer = fc.ManHconn.AsyncConsume;
                    if (consumer != null)
                        consumer.RaiseEvent(fc.ManHconn, MQC.MQRC_CONNECTION_QUIESCING);

                    // trigger getWait on proxyQueue
                    ArrayList proxyQueues = new ArrayList(fc.mqfap.ProxyQueueList.Values);
                    // A SynchronizationLockException from one queue is traced, and the remaining
                    // queues are still released.
                    lock (fc.mqfap.ProxyQueueList.SyncRoot)
                    {
                        foreach (MQProxyQueue pq in proxyQueues)
                        {
                            try
                            {
                                pq.ReleaseWaitingGetters();
                            }
                            catch (SynchronizationLockException sle)
                            {
                                TrException(probeId, sle);
                            }
                        }
                    } //lock proxy Q's list
                } // while
            }
            TrExit(probeId);
        } /* MQFAPConnection.QmQuiescing */

    }
}
