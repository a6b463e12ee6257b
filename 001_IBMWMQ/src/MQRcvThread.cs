using System;
using System.Net;
using System.Threading;

namespace IBM.WMQ
{
  /// <summary>
  /// Class part of receive queue for MQI calls
  /// </summary>
  internal class MQRcvThread : MQBase
  {
    private const string sccsid = "@(#) lib/dotnet/pc/winnt/nmqi/managed/MQRcvThread.cs, dotnet, p701, p701-112-140304  1.5.1.5 10/09/22 11:28:05";

    #region  Class Member variables
    internal static int syncRequestId = 0;
    internal static int asyncRequestId = 1;
    private static int threadCount = 0;
    #endregion Class Member variables

    #region Private Data

    private IMQCommsBuffer commsBuffer = null;
    private MQTCPConnection mqTCPConnection = null;
    private MQCommsBufferPool commsBufferPool = null;
    private readonly MQFAPConnection mqFapConn = null;

    private System.Threading.Thread RcvThread = null;
    private bool disconnecting = false;
    internal ushort ccsid;

    #endregion Private Data

    #region Constructors
    /// <summary>
    /// Constructor for MQRcvThread
    /// </summary>
    /// <param name="tcpConn">Tcp connection object</param>
    /// <param name="pool">Commsbuffer pool</param>
    /// <param name="fapCon">FAP connection object</param>
    internal MQRcvThread(MQTCPConnection tcpConn, MQCommsBufferPool pool, MQFAPConnection fapCon)
    {
        string param = sccsid;
        object[] objArr = new object[] { tcpConn, pool, fapCon };
        TrConstructor(param, objArr);
        mqTCPConnection = tcpConn;
        commsBufferPool = pool;
        mqFapConn = fapCon;
    }
    #endregion Constructors

    private int tshType;
    private int segmentType;
    private int ctrlFlags;
    private int convId = -1;
    private int requestId = -1;

    #region Class methods
    #region run method
    internal void Run()
    {
      /* ********************************************************* */
      /*                                                           */
      /* Function:                                                 */
      /*                                                           */
      /*   Run                                                     */
      /*                                                           */
      /* Function Description  :                                   */
      /*                                                           */
      /* Retrieve data from the server over the socket, assemble   */
      /* the correct segments thats part of the same flow and      */
      /* send it up to the execution unit.                         */
      /*                                                           */
      /* ********************************************************* */

      uint probeId = 0597;
      TrEntry(probeId);


      IMQCommsBuffer localCommsBuffer = null;

      // this allows the ISUPPORTEDEXIT to determine what thread is being used
      System.Threading.Thread.SetData(System.Threading.Thread.GetNamedDataSlot("MQ_CLIENT_THREAD_TYPE"), 1);
      try
      {
        try
         {
           // The counter is not synchronized. It only names threads for tracing, so two threads
           // could end up with the same name.
           threadCount += 1;
           Thread.CurrentThread.Name = "RcvThread" + threadCount;
           RcvThread = Thread.CurrentThread;
         }
         catch (Exception ex) {
           TrException(probeId,ex, 1);
         }

         // Each pass handles one complete segment. The loop ends only on a null or empty buffer or
         // on an exception.
         for ( ; ; )
         {

           localCommsBuffer = ReceiveBuffer();
           // Assume something is seriously wrong with the client if it receives a nul
           // buffer, however it an happen if the server refuses a heartbeat send

           if( (localCommsBuffer == null) || ( localCommsBuffer.DataAvailable == 0 ) )
           {

              // On a heartbeat the server will refuse to send back any data, the
              // end result is that the failing client is shown as Quiescing or
              // Connetion broken. To resolve this we'll
              // need to check for null being returned from Receive

              if ( disconnecting )
              {
                // We are going down anyway and have been flagged as disconnecting so we
                // break out of the loop below. Since socket is either already closed or we have initiated a
                // close, its safe to break out of the for(;;) loop and exit the Listener thread
                break;
              }
              TrException(probeId, new System.Exception("Server refused to send any data.(Received null as data into ReceiverThread::RUN"));
              break;
           }


           // 28 bytes is the smallest header read here. The short form uses bytes up to offset 27,
           // and the socket action struct starts at offset 28.
           if (localCommsBuffer.DataAvailable < 28)
           {
              TrException(probeId, new System.Exception("Invalid Data Received from the Server"));
              throw new MQException(MQC.MQCC_FAILED, 2009);
           }

           //  Get the type of loop to performldc
           byte b = localCommsBuffer.Buffer[(localCommsBuffer.DataPosition + 3)];
           tshType = MQTSH.GetTshType(b);


           switch(tshType)
           {
             case 1:

                segmentType = localCommsBuffer.Buffer[localCommsBuffer.DataPosition + 17];
                ctrlFlags= localCommsBuffer.Buffer[localCommsBuffer.DataPosition + 18];

               // The conversation and request ids are stored big-endian at offsets 8 and 12. They
               // are converted the same way as the segment length.
               convId = IPAddress.HostToNetworkOrder(BitConverter.ToInt32(localCommsBuffer.Buffer, localCommsBuffer.DataPosition + 8));

               requestId = IPAddress.HostToNetworkOrder(BitConverter.ToInt32(localCommsBuffer.Buffer, localCommsBuffer.DataPosition + 12));

               MQFAPConnection fapConnection= mqTCPConnection.GetFapConnectionFromList(convId);

               // A conversation id of 1 is accepted without a matching connection, because its
               // synchronous replies go to the owning connection.
               if((fapConnection==null) && (convId!= 1))
               {
                  TrText(probeId, "RECEIVETHREAD::RUN(Ignored sync TSH forunknown fapConnection. RequestID= " + requestId);
                  continue;
               }

               // A synchronous reply goes to its connection first. Only convId 1 with no listed
               // connection falls back to mqFapConn.
               if(requestId ==syncRequestId)
               {

                 if(fapConnection != null)
                 {
                      fapConnection.DeliverData(localCommsBuffer);
                      continue;
                 }

                 if(convId==1) // MANDATORY for FAP 10 and ABOVE
                 {
                      mqFapConn.DeliverData(localCommsBuffer);
                      continue;
                 }

               }

               // Past this point every path dereferences fapConnection, so an unknown conversation
               // is dropped here.
               if(fapConnection == null)
               {
                  TrText(probeId, "RECEIVETHREAD::RUN(Ignored TSH for unknown fapConnection. RequestID= " + requestId);
                  continue;
               }

               // Only segment types 13 (message) and 15 (notification) are valid on the
               // asynchronous request id. Any other type raises a failure report and an exception,
               // which ends the thread.
               if(requestId ==asyncRequestId)
               {

                 switch(segmentType)
                 {

                    case 13:
                    case 15:
                   MQProxyQueueManager targetQm = fapConnection.ProxyQueueManager;
                   if(targetQm == null)
                   {
                          //FFST to report the error
                          CommonServices.SetValidInserts();
                          CommonServices.ArithInsert1 = (uint)segmentType;
                          CommonServices.CommentInsert1 = "MQProxyQueueManager not found for Received Data.";
                          FFST(sccsid,"215",probeId,1,536908307u,0);
                          throw new MQManagedClientException("MQProxyQueueManager not found for Received Data.",MQC.MQCC_FAILED,MQException.MQRC_UNEXPECTED_ERROR);
                   }

                   // the following code is here to check if the receive exit exists and  serializes functions
                   if(fapConnection.exits != null && fapConnection.exitsActive && fapConnection.exits.receiveExitDefined)
                   {
                      int rsLength = 0;
                      int pe = localCommsBuffer.DataAvailable;
                      byte[] tempBuffer = localCommsBuffer.Buffer;
                      int pf = tempBuffer.Length;

                      // The exit call is made while holding the connection's exit lock, so receive
                      // exits are not run at the same time as other exit calls on that connection.
                      fapConnection.RequestLockOnExitCall(localCommsBuffer);
                      try
                      {
                        localCommsBuffer.Buffer = fapConnection.exits.ProcessReceiveExits(ref tempBuffer, ref rsLength, ref pe, ref pf);
                      }
                      finally
                      {
                        // Always release the lock in case of an exception.
                        fapConnection.ReleaseLockOnExitCall(localCommsBuffer);

                        // The exit may return a different array, start offset and length. The
                        // buffer's position and available count are reset from the values it
                        // passed back, and these are applied even if the exit throws.
                        localCommsBuffer.DataPosition = rsLength;
                        localCommsBuffer.DataAvailable = pe;
                        localCommsBuffer.DataUsed = 0;
                      }
                   }

                   if(segmentType==13)
                   {
                      targetQm.AddMessage(localCommsBuffer);
                      continue;
                   }
                   else if(segmentType==15)
                   {

                     targetQm.ReceiveNotification(localCommsBuffer);
                     continue;
                   }
                   break;
                 default:
                 CommonServices.SetValidInserts();
                 CommonServices.ArithInsert1 = (uint)segmentType;
                 CommonServices.CommentInsert1 = "Unexpected Asynchronous flow received from Server.";
                 FFST(sccsid,"269",probeId,1,536908307u,0);
                 throw new MQManagedClientException("Unexpected Asynchronous flow received from the Server",MQC.MQCC_FAILED,MQException.MQRC_UNEXPECTED_ERROR);

                 }
               }

               // Odd request ids are used for exchange replies, which are delivered by id. Even
               // ids other than the synchronous one are dropped without notice.
               if (requestId % 2 == 1)
               {
                   // odd numbers are reserved for exchange. unique id per connection so if other requests other than exchange
                   // from the same connection will interfere with threads waiting for response for that request type.
                   fapConnection.DeliverExchangeReply(requestId, localCommsBuffer);
               }
               continue;

             case 2:
               // In the short header the segment type and flags sit at offsets 9 and 10, not at 17
               // and 18.
               segmentType = localCommsBuffer.Buffer[localCommsBuffer.DataPosition + 9];
               ctrlFlags = localCommsBuffer.Buffer[localCommsBuffer.DataPosition + 10];
               if( segmentType == 12 )
               {
                 MQSOCKACT socketAction = new MQSOCKACT();
                 socketAction.ReadStruct(localCommsBuffer.Buffer, (localCommsBuffer.DataPosition + 28));
                 switch( socketAction.Type )
                 {
                   // Only action 7 (quiescing) and action 3 (failure, reason 2202) are acted on.
                   // Every other action, known or not, is ignored.
                   case 1:
                   case 2:
                   case 4:
                   case 5:
                   case 6:
                   default: /* Unknown action */
                     break;
                   case 7:
                     mqFapConn.QmQuiescing();
                     break;
                   case 3:
                     MQException ex = new MQException(MQC.MQCC_FAILED, 2202);
                     mqFapConn.AsyncFailureNotify(ex, true);
                     break;
                 }
               }
               else if( segmentType == 9 )
               {
                 // The meaning of control flag bit 1 is reversed at FAP level 10. From level 10 up
                 // a set bit is a request that needs a reply; below 10 a clear bit is.
                 // SendHeartBeat encodes its flag with the same reversal.
                 if( mqFapConn.FapLevel >= 10 )
                 {
                   if( (ctrlFlags & 1) != 0 )
                   {
                     SendHeartBeat(2);
                   }
                   else
                   {
                    TrText(probeId, "Response to a heartbeat request received");
                   }
                 }
                 else
                 {
                   if( (ctrlFlags & 1) != 0 )
                   {
                    TrText(probeId, "Response to a heartbeat request received");
                   }
                   else
                   {
                      SendHeartBeat(2);
                   }
                 }
               }

               else if( segmentType == 11 )
               {
                 // Build a TSH for reply
                  MQTSH replyTsh = new MQTSH(false);
                  int n = replyTsh.GetLength();
                  byte[] buff = new byte[n];
                  // The status reply is a bare header with no body, sent straight back on the
                  // socket.
                  replyTsh.Initialize(n, 5, 64, ccsid);
                  replyTsh.WriteStruct(buff, 0);

                 TrCommsData(probeId, 2, "RECEIVETHREAD::rfpTST_STATUS_INFORMATION", 0, n, buff);

                 mqTCPConnection.SendData(buff, 0, n);
               }


               break;  // break off from the case statement
             default:
                 // if TSH type itself is unknown, there is no point in continuing at all
                  TrException(probeId, new System.Exception("Invalid Data Received from the Server"));
                  throw new MQException(MQC.MQCC_FAILED, 2009);
           }

         }
       }
       /*
        * If MQRcvThread gets a ThreadAbortException, it indicates that the underlying
        * socket has been closed as consequence of the MQPoxyQueueManager.Close()
        * Currently, this exception is not handled and we jsut exit out of the
        * thread without doing anything else.
        */
       catch(ThreadAbortException)
       {
         TrText(probeId, "(Expected)Receiver thread is being aborted as the underlying socket is closed.");
         // we don't want it to propagate upwards thus, subverting the function of
         // MQProxyQueueManager
       }
       catch( Exception ex )
       {
          TrException(probeId, ex, 2);

          // Any other failure is reported to the connection. The connection is then closed, unless
          // a disconnect is already under way.
          mqFapConn.AsyncFailureNotify(ex, false);
          if( !disconnecting && mqFapConn != null)
          {
              mqFapConn.Disconnect();
          }
       }
       finally
       {

          TrExit(probeId);
       }
    }
    #endregion run method

    #region ReceiveBuffer method
    private IMQCommsBuffer ReceiveBuffer()
    {
      //--------------------------------------------------------------------//
      //                                                                    //
      // Description:                                                       //
      //                                                                    //
      //   Receive TSH and construct a buffer of the given size.            //
      //                                                                    //
      //--------------------------------------------------------------------//

      uint probeId = 0598;
      TrEntry(probeId);

      IMQCommsBuffer localCommsBuffer  = null;
      int currentLength = 0;  // Available data periodically removed into new buffers

      // widen the lengths to the type of the buffer length; prevents the need for multiple typecasts.
      int currentSegLen = 0;
      int nextSegLen = 0;

      try
      {
        int bytesRead;

        for (; ; )
        {
          if ((commsBuffer != null) &&
              ((currentLength = commsBuffer.DataAvailable) >= 28))
          {
            // We have data buffered, so attempt to get what's required out of that
            // before we give up and issue a RECV for more.
            // First, check the current length. Extract the segment length from the buffer
            currentSegLen = BitConverter.ToInt32(commsBuffer.Buffer,
                                                 commsBuffer.DataUsed + 4);
            // Each segment's length is a 4-byte big-endian value at offset 4 of its header;
            // HostToNetworkOrder reverses the bytes on a little-endian host, so bytes 00 00 01 00
            // become 256.
            nextSegLen = IPAddress.HostToNetworkOrder(currentSegLen);

            // A segment is split out only once it is wholly buffered. A zero or negative length
            // never matches, so the loop keeps reading more data instead of returning.
            if (nextSegLen > 0 && nextSegLen <= currentLength)
            {
              // Allocated another buffer from the pool for this data
              localCommsBuffer = commsBufferPool.AllocateBuffer(nextSegLen);

              // Copy out the segment into the data part of the the buffer -
              // make sure we don't touch the DataAvailable or DataPosition members
              Buffer.BlockCopy(commsBuffer.Buffer,
                               commsBuffer.DataUsed,
                               localCommsBuffer.Buffer,
                               0,
                               nextSegLen);

              // make sure the local buffer data members are updated, otherwise corruption results!
              localCommsBuffer.AddUseCount(1);
              localCommsBuffer.DataAvailable = nextSegLen;
              localCommsBuffer.DataPosition = 0;
              localCommsBuffer.DataUsed = 0;

              // update the global buffer AFTER copying the data
              commsBuffer.AddUseCount(1);
              // DataUsed and DataAvailable move together, so DataUsed always marks the next unread
              // header. For example, a 300-byte read holding segments of 100 and 200 yields
              // DataUsed 100 and DataAvailable 200 after the first split.
              commsBuffer.DataUsed += nextSegLen;
              commsBuffer.DataAvailable -= nextSegLen;

              break;
            }
          }

          // If we couldn't get what we need from the buffered data, then read another buffer
          IMQCommsBuffer localCommsBufferTwo = null;

          if (commsBufferPool != null)
          {
            // The new buffer is sized to the transmission size plus 8, and the carried-over tail
            // is copied to its start. A partial segment therefore sits at offset 0, with the rest
            // of the buffer free for the next read.
            localCommsBufferTwo = commsBufferPool.AllocateBuffer((int)mqTCPConnection.maxTransmissionSize + 8);
          }
          else
          {
            System.Exception ex = new System.Exception("Value cannot be null for CommsBufferPool");
            TrException(probeId,ex);
            throw ex;
          }

          // Copy unused data into the new buffer
          if (currentLength != 0)
          {
            Buffer.BlockCopy(commsBuffer.Buffer, commsBuffer.DataUsed, localCommsBufferTwo.Buffer, 0, currentLength);
            localCommsBufferTwo.DataAvailable = currentLength;
          }

          // Release the old comms buffer
          if (commsBuffer != null && commsBuffer.UseCount>0)
          {
            commsBuffer.Free();
          }

          // Use new buffer from now on
          commsBuffer = localCommsBufferTwo;

          // Read new buffer from the socket
          bytesRead = ReceiveData();
          // A zero or negative count ends the loop with a null result. Run treats that as the
          // server refusing data, or as a normal exit while disconnecting.
          if (bytesRead <= 0)
          {
            TrException(probeId,new System.Exception("Received " + bytesRead + "bytes of data from server"));
            localCommsBuffer = null;
            break;
          }


          // ReceiveData returns the carried-over bytes plus the newly read ones, so this is the
          // whole valid length counted from offset 0.
          commsBuffer.DataAvailable = bytesRead;
          commsBuffer.DataUsed = 0;
          currentLength = bytesRead;

          continue;
        }
      }
      finally
      {
        TrExit(probeId);

      }

      // If there is any error, the comms buffer could be null at this point
      // We have no option but to return the buffer but ensure that the calling layer
      // sanitycheck the buffer for weird and wonderful things.
      return localCommsBuffer;
    }
    #endregion ReceiveBuffer method

    #region ReceiveData method
    private int ReceiveData()
    {
      //--------------------------------------------------------------------//
      //                                                                    //
      // Description:                                                       //
      //                                                                    //
      //   Receive TSH and construct a buffer of the given size.            //
      //                                                                    //
      //--------------------------------------------------------------------//

      uint probeId =  0599;
      TrEntry(probeId);

      // The read appends after the bytes already carried into the buffer. bufferLength is the free
      // space that remains, for example 32776 - 40 = 32736.
      int bytesReadSoFar = commsBuffer.DataAvailable;
      int returnedBytes = bytesReadSoFar;

      // the bytes read from ReceiverData
      int rBytesRead = -1;
      int bufferLength = 0;

      try{

          byte[] segSizeBytes = commsBuffer.Buffer;
          bufferLength = segSizeBytes.Length - returnedBytes;


           if (mqTCPConnection.IsSocketConnected()) {
               rBytesRead = mqTCPConnection.ReceiveData(ref segSizeBytes,ref returnedBytes, ref bufferLength);
           }
           else {
               TrText(probeId,"Unable to read data as underlaying Socket Disconnected");
               return rBytesRead;
           }

           TrData(probeId, 0, "RECEIVED DATA(Length) = " + bufferLength, returnedBytes, bufferLength, segSizeBytes);
          // The receive call takes the array by ref and may hand back a different one, so the
          // buffer is written back to keep the comms buffer on the current array.
          commsBuffer.Buffer = segSizeBytes;

          // A negative count while disconnecting is reported as 0, which ends the caller's loop
          // quietly. Otherwise it raises reason 2009.
          if (rBytesRead < 0)
           {
           // If disconnecting is true, Disconnect is in progress and this thread
           // is being killed by the Disconnect thread.
           // Hence we'll not do anything as it is expected
           if (disconnecting)
           {
              returnedBytes = 0;
           }
           else
           {

              TrException(probeId, new MQManagedClientException("Server returned" + rBytesRead + " of data." +
                                                     "At this point we'll need to disconnect and let application know about this failure", 2, 2009));
              throwNewMQException(MQC.MQCC_FAILED, 2009);
          }
       }
       else
       {
          returnedBytes += rBytesRead;
       }

      }

   catch (ThreadAbortException threadAbortException)
   {
       // This could be a valid scenario, hence we will just log this here and not propagate
       // the exception to the detriment of the Thread functioning properly
       TrException(probeId, threadAbortException, 1 );
       TrText(probeId, "Receiver thread is being aborted as the underlying socker is closed.");
   }
   catch( Exception ex )
   {
       TrException(probeId, ex, 2 );
       throw;

   }
   finally
   {
       TrExit(probeId);
   }

   return returnedBytes;
   }
    #endregion ReceiveData method

    #region SetDisconnecting method
    internal void SetDisconnecting()
    {
      uint probeId = 0600;
      TrEntry(probeId);

      // Once set, a failed or empty receive is treated as a normal exit rather than a connection
      // failure.
      disconnecting = true;

      TrExit(probeId);
    }
    #endregion SetDisconnecting method

    #region heartbeat method
    /// <summary>
    /// Type 1 sends a heartbeat request and type 2 sends a reply. The flag polarity depends on the
    /// FAP level, matching the check in Run.
    /// </summary>
    internal void SendHeartBeat(int heartBeatType)
    {
      uint probeId = 0601;
      TrEntry(probeId, new object[] { heartBeatType });

      // Construct a TSH record
      MQTSH tsh = new MQTSH(false);

      // Calculate the size
      int bufferSize = 28;

      try
      {
        tsh.Initialize(bufferSize, 9, 0, ccsid);

        // Allocate a buffer of the right size
        byte[] buff = new byte[bufferSize];

        tsh.Id = MQTSH.rfpTSH_C_ID;

        if (mqFapConn.FapLevel >= 10)
        {
          switch (heartBeatType)
          {
            case 1:
              tsh.ControlFlags1 = (byte)(tsh.ControlFlags1 | 1); /* "Should be rejected" flag       */
              break;
            case 2:
              tsh.ControlFlags1 = (byte)(tsh.ControlFlags1 & ~1); /* Not "should be rejected" flag  */
              break;
          }
        }
        else
        {
          switch (heartBeatType)
          {
            case 1:
              tsh.ControlFlags1 = (byte)(tsh.ControlFlags1 & ~1);
              break;
            case 2:
              tsh.ControlFlags1 = (byte)(tsh.ControlFlags1 | 1);
              break;

          }
        }


        tsh.WriteStruct(buff, 0);

        // When the socket is already disconnected, the heartbeat is silently skipped rather than
        // raising an error.
        if (mqTCPConnection.IsSocketConnected())
        {
          mqTCPConnection.SendData(buff, 0, bufferSize);
        }
      }
      finally
      {
        TrExit(probeId);
      }
    }
    #endregion heartbeat method
    #endregion Class methods
  }
}
