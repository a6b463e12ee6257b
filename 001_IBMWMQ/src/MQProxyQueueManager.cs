using System;
using System.Collections;

namespace IBM.WMQ
{
    /// <summary>
    /// MQProxyQueueManager is an object that manages ProxyQueue objects over a fapConnection. 
    /// It forms part of a transient object lattice representing a connection chosen with a FAP
    /// (V7 client server wire protocol), and is constructed internally on that basis. The top 
    /// level object for this connection is the MQFAPConnection. 
    /// 
    /// This class, MQProxyQueueManager, is constructed when a connection to 
    /// a Server Queue Manager is required over a FAP connection. It creates a lattice 
    /// containing the following objects   
    /// 
    /// MQFAPConnection  -- | MQProxyQueueManager -- ProxyQueue ..
    ///                     | MQCommsBufferPool  -- IMQCommsBuffer ..
    ///                     | MQPrimaryInputBuffer
    /// 
    /// see MQAsyncStatus for details of the form that child objects of a connection lattice have.
    /// </summary>
    internal class MQProxyQueueManager : MQManagedObject
    {
        // SCCS info
        private const string sccsid = "@(#) lib/dotnet/pc/winnt/nmqi/managed/MQProxyQueueManager.cs, dotnet, p701, p701-112-140304  1.1.1.1 09/08/17 00:18:02";

        //******************************************************************/
        //                                                                 */
        // STATE INFORMATION
        // The PQManager has state that pertains to open ProxyQueues       */
        //******************************************************************/

        //hashtable mapping bind ids to proxy queue objects                   */
        private Hashtable proxyQueues;

        //fap connection associated with this proxyqueue manager              */
        private MQFAPConnection fapConn;

        //commsbuffer pool                                                    */
        internal MQCommsBufferPool commsBufferPool;

        // object used for syncing, when finding and setting pqueue properties*/
        private Object findingPQueue = new Object();

        //Standard Header for comms buffers */
        private MQTSH tsh = new MQTSH(true);
        
        /// <summary>
        /// Construct a MQProxyQueueManager off a FAP connection .
        /// This sets up state etc. 
        /// </summary>
        /// <param name="connection">The fap connection that the proxyqueue manager manages queues for.
        /// </param>
        /// <param name="pool">The buffer pool tracking buffers for the fap comms layer.</param>        
        internal MQProxyQueueManager(MQFAPConnection connection, MQCommsBufferPool pool)
        {
            TrConstructor(sccsid, new object[] { connection, pool });

            // The connection and the buffer pool are kept for every proxy queue created later, so
            // all of those queues share this pool.
            fapConn = connection;
            proxyQueues = new Hashtable();
            commsBufferPool = pool;
        }


        /// <summary>
        /// Gets a ProxyQueue object assocated with the connection.
        /// This does not signal MQ to associate a real queue yet.
        /// That happens when the OPEN call is done.
        /// </summary>
        internal MQProxyQueue CreateProxyQueue()
        {
            uint probeId = 537;
            TrEntry(probeId);
            MQProxyQueue proxyQueue = null;

            try
            {
                // constructor sets up the queue as well
                proxyQueue = new MQProxyQueue(fapConn, commsBufferPool);
            }
            finally
            {
                TrExit(probeId);
            }
            return proxyQueue;
        }

        /// <summary>
        /// Find ProxyQueue in the hashtable given a proxy queue's client id. 
        /// </summary>
        /// <param name="clientId">client id is equal to ProxyQueue handle</param>
        /// <returns>the ProxyQueue or throw</returns>
        internal MQProxyQueue FindProxyQueue(int clientId)
        {
            uint probeId = 538;
            TrEntry(probeId, clientId);
            MQProxyQueue proxyQueue = null;

            try
            {
                //Sync access to the collection of proxy queues to retrieve one.
                lock (findingPQueue)
                {
                    // The key is the boxed clientId, which must equal the hObj given to
                    // SetIdentifier. A missing key yields null rather than an exception.
                    proxyQueue = (MQProxyQueue)proxyQueues[clientId];
                    // The caller never receives null. Any untracked id is reported as an
                    // unexpected-error failure.
                    if (proxyQueue == null)
                    {
                        MQManagedClientException e = new MQManagedClientException("No proxy queue with ClientId " + clientId,
                            MQC.MQCC_FAILED,
                            MQC.MQRC_UNEXPECTED_ERROR);
                        TrException(probeId, e);
                        throw e;
                    }
                }
            }
            finally
            {
                TrExit(probeId);
            }

            return proxyQueue;
        }
        /// <summary>
        /// Set an identifier obtained from the client on a proxy queue
        /// and allow us to start tracking the proxy queue in our collection of queues.
        /// The proxy queue is usually identfied by its clientid.
        /// </summary>
        /// <param name="proxyQueue">proxy queue to set IDs on and keep track of</param>
        /// <param name="hObj">real queue manager's object handle for the actual queue</param>
        /// <param name="openOptions">Open options associated with the queue</param>
        /// <param name="defReadAhead">MQGMO_READ_AHEAD_X flag in the open/connect option
        /// that resulted in the read a head default.  </param>
        internal void SetIdentifier(MQProxyQueue proxyQueue, int hObj, int openOptions,
            int defReadAhead)
        {
            uint probeId = 539;
            TrEntry(probeId, proxyQueue, hObj, openOptions, defReadAhead);

            try
            {
                //Once, the opened queue is tracked, allow access to it as well.
                lock (proxyQueues.SyncRoot)
                {
                    // The queue gets its handle and options before it is added, so any queue found
                    // in the table already carries its hObj.
                    proxyQueue.SetIdentifier(hObj, openOptions, defReadAhead);
                    // Hashtable.Add throws ArgumentException if this hObj is already tracked, so
                    // each handle maps to at most one proxy queue.
                    proxyQueues.Add(hObj, proxyQueue);
                }

            }
            finally
            {
                TrExit(probeId);
            }
        }
        /// <summary>
        /// Remove a ProxyQueue from keeping track of. 
        /// </summary>
        /// <param name="proxyQueue">proxy queue to remove</param>
        internal void DeleteProxyQueue(MQProxyQueue proxyQueue)
        {
            uint probeId = 540;
            TrEntry(probeId, proxyQueue);

            try
            {
                lock (proxyQueues.SyncRoot)
                {
                    //If the queues don't match throw
                    int hObj = proxyQueue.Hobj;
                    // The Hashtable indexer returns null for a missing key, so a queue that was
                    // never tracked also fails the identity check below.
                    MQProxyQueue tempProxyQueue = (MQProxyQueue)proxyQueues[hObj];

                    // This is a reference comparison. Another queue object registered under the
                    // same hObj is treated as an inconsistency and is not removed.
                    if (tempProxyQueue != proxyQueue)
                    {
                        CommonServices.SetValidInserts();
                        CommonServices.ArithInsert1 = 1;
                        // The channel name is recorded as a failure insert so that the report
                        // identifies the connection.
                        CommonServices.CommentInsert1 = fapConn.NegotiatedChannel.ChannelName.Trim();
                        FFST(sccsid, "189", probeId, 1, 0x20009213, 0);
                        MQManagedClientException e = new MQManagedClientException(MQC.MQRC_UNEXPECTED_ERROR, 0, 0,
                                                                                  "Queue in hashtable does not match queue being deleted",
                                                                                  "Queue in Hashtable : " +
                                                                                  tempProxyQueue,
                                                                                  "Queue to be delted : " +
                                                                                  proxyQueue, MQC.MQCC_FAILED,
                                                                                  MQC.MQRC_UNEXPECTED_ERROR);
                        TrException(probeId, e);
                        throw e;
                    }
                    else
                    {
                        //Else remove it.
                        proxyQueues.Remove(hObj);
                    }
                }
            }
            finally
            {
                TrExit(probeId);
            }
        }
        /// <summary>
        /// Add a async message to the buffer
        /// </summary>
        /// <param name="buffer">async buffer</param>
        internal void AddMessage(IMQCommsBuffer buffer)
        {
            uint probeId = 541;
            TrEntry(probeId, buffer);

            MQASYNC_MESSAGE async = new MQASYNC_MESSAGE();
            MQProxyQueue proxyq = null;
            int length = tsh.GetLength();
            int bufLength = buffer.Buffer.Length;
            byte[] msgBuf = new byte[bufLength];
            // The whole buffer is copied first because it is freed on the next line, and all
            // parsing below works only on this private copy.
            System.Buffer.BlockCopy(buffer.Buffer, 0, msgBuf, 0, bufLength);

            buffer.Free();
            
            try
            {
                // The header is initialized with the full copied length before it reads itself
                // from offset 0 of that copy.
                tsh.Initialize(bufLength, 0, 0, 0);
                length = tsh.ReadStruct(msgBuf, 0);
                // The async message header is read starting where the transmission header ended,
                // and the returned offset tells the queue where the message data begins.
                length = async.ReadStruct(msgBuf, length);
                
                //Match the async to the queue
                proxyq = FindProxyQueue(async.asyncMsg.hObj);
                if (proxyq != null)
                {
                    proxyq.AddMessage(tsh, async, msgBuf, length);
                }
                else
                {
                    CommonServices.SetValidInserts();
                    CommonServices.ArithInsert1 = 1;
                    CommonServices.CommentInsert1 = fapConn.NegotiatedChannel.ChannelName.Trim();
                    FFST(sccsid, "256", probeId, 1, 0x20009213, 0);
                }
            }
            finally
            {
                TrExit(probeId);
            }
        }
        /// <summary>
        /// Add an event notification
        /// </summary>
        /// <param name="buffer">async buffer</param>
        internal void ReceiveNotification(IMQCommsBuffer buffer)
        {
            uint probeId = 542;
            TrEntry(probeId, buffer);

            int length = tsh.GetLength();
            MQNOTIFICATION noTification = new MQNOTIFICATION();
            MQProxyQueue proxyq = null;

            try
            {
                // The notification is parsed at the offset just past the transmission header. This
                // must happen before Free, because it reads straight from buffer.Buffer.
                length += noTification.ReadStruct(buffer.Buffer, length);
                buffer.Free();

                //Match the notification to the queue
                proxyq = FindProxyQueue(noTification.notify.hObj);
                if (proxyq != null)
                {
                    proxyq.ReceiveNotification(noTification);
                }
                else
                {
                    CommonServices.SetValidInserts();
                    CommonServices.ArithInsert1 = 1;
                    CommonServices.CommentInsert1 = fapConn.NegotiatedChannel.ChannelName.Trim();
                    FFST(sccsid, "299", probeId, 1, 0x20009213, 0);
                }
            }
            finally
            {
                TrExit(probeId);
            }

        }
        /// <summary>
        /// Get an enumerator for the list of proxyQueues.
        /// </summary>
        /// <returns>the enumerator, or null if no queues are tracked</returns>
        internal IEnumerator ProxyQueueList()
        {
            uint probeId = 543;
            TrEntry(probeId);

            IEnumerator enumerator = null;

            try
            {
                lock (proxyQueues.SyncRoot)
                {
                    // Returns null when no queue is tracked, so callers must test for null before
                    // enumerating.
                    if (proxyQueues != null && proxyQueues.Count > 0)
                        enumerator = proxyQueues.Values.GetEnumerator();

                }
            }
            finally
            {
                TrExit(probeId);
            }
            return enumerator;
        }

    } //End of MQProxyQueueManager

}
