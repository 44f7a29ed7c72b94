/*
 * Serves one OBEX connection over a Bluetooth session stream. Start queues a pool work item that
 * runs m_process; that loop reads one request at a time, dispatches it by status code to a request
 * method, and then writes the head of m_TxQueue back to the stream. Each request method raises one
 * of the session's events, which the owning service subscribes to, and maps the Response it
 * returns to an OBEX status reply. PUT and GET bodies pass through a shared ObexStream: a pool
 * work item runs the OnPutRequest or OnGetRequest handler against it, while the loop writes
 * incoming chunks in or reads outgoing chunks out, one packet per request, counted by
 * m_packageCount. OnConnectRequest must be attached before the first Connect arrives, or
 * m_connectRequest throws.
 */
using System;
using System.IO;
using System.Threading;
using System.Collections;
using System.Text;

using System.Runtime.CompilerServices;

namespace Privitix.Protocols.Obex.OBEXService
{
    /// <summary>
    /// Handles an open OBEX Service session (connection)
    /// </summary>
    /// <remarks>
    ///		Note! The use of this framework requres knowlage about OBEX Service
    ///		proceadures.
    ///		
    ///		This class can not be used directly by the programmer.
    ///	</remarks>
    internal class ObexServiceSession
	{
        /// <summary>
        /// Passed as the work-item state to m_IOThreadWrapper to choose between running the PUT
        /// handler, the GET handler or the main processing loop.
        /// </summary>
        enum ThreadStateObject { PUT, GET, PROCESS };
        #region Globalvariabels
        /// <summary>
        /// Pending replies. The loop sends only the head, one per pass, while the request methods
        /// and the PUT/GET worker items append to it; it is wrapped with ArrayList.Synchronized in
        /// the constructor because those appends come from other threads.
        /// </summary>
        ArrayList m_TxQueue = null;
        /// <summary>
        /// Refreshed from m_session.Stream at the top of every loop pass, so it follows whatever
        /// stream the Bluetooth session currently exposes.
        /// </summary>
        Stream m_stream = null;
        Privitix.BlueTools.Session m_session = null;
        ObexSession m_obexSession = null;
        ObexFolder m_rootFolder = null;
        Privitix.BlueTools.RemoteDevice m_remoteDevice = null;
        /// <summary>
        /// The request being handled in the current pass; every request method reads its headers
        /// from here rather than taking it as a parameter.
        /// </summary>
        ObexMsg m_currentRxMsg = null;
        /// <summary>
        /// The client's maximum packet size taken from its Connect request, already converted from
        /// big-endian.
        /// </summary>
        ushort m_iClientBuf = 0;
        /// <summary>
        /// Packets exchanged so far in the current PUT or GET; zero means the next PUT or GET
        /// packet starts a new transfer and queues a new worker item.
        /// </summary>
        int m_packageCount = 0;
        /// <summary>
        /// Loop condition for m_process; cleared by a successful or defaulted disconnect, by
        /// Shutdown, or by m_handleAsynchronousError when an error handler is attached.
        /// </summary>
        bool m_bConnected = false;
        /// <summary>
        /// Negotiated packet size, the smaller of the local and client maximums; it stays zero
        /// until a Connect has been handled, and m_getRequest sizes its body chunks from it.
        /// </summary>
        ushort m_buffer = 0;
        /// <summary>
        /// The file of the current PUT or GET, handed to the worker item's handler.
        /// </summary>
        ObexFile m_obexFile;
        /// <summary>
        /// Carries body data between the processing loop and the worker item's handler; replaced at
        /// the start of each PUT, named GET and successful folder listing.
        /// </summary>
        ObexStream m_obexStream;
        // Set when the PUT handler has finished with the file, so the final reply follows it.
        ManualResetEvent m_putHandled = new ManualResetEvent(true);
        /// <summary>
        /// ObexFTP adds CONNID and WHO headers to the connect reply; ObexObjectPush sends every
        /// PUT, even without a BODY, to the put path instead of the delete path.
        /// </summary>
        ObexServiceType m_obexServiceType;
        /// <summary>
        /// Held by the PROCESS work item for the whole run of m_process, so only one processing
        /// loop per session runs at a time.
        /// </summary>
        object syncObject = new object();
        /// <summary>
        /// Running count of body bytes in the current transfer, used for debug output; reset when a
        /// PUT or GET completes.
        /// </summary>
        int m_iData = 0;
        private bool debug = false;
        /// <summary>
        /// Compared byte for byte against the TYPE header of a GetPath request to decide whether a
        /// folder listing is being asked for.
        /// </summary>
        private static byte[] FolderListingObject = {0x78, 0x2D, 0x6F, 0x62, 0x65, 0x78, 0x2F, 0x66, 0x6F, 0x6C, 0x64, 0x65, 0x72, 0x2D, 0x6C, 0x69, 0x73, 0x74, 0x69, 0x6E, 0x67, 0x00};
        #endregion
        #region Functions

        /// <summary>
        /// Initiates the OBEX session.
        /// </summary>
        /// <param name="session">
        /// the open Bluetooth session
        /// </param>
        /// <param name="rootFolder">
        /// the root folder of the OBEX session
        /// </param>
        /// <param name="obexServiceType">
        /// the type of obex service to support
        /// </param>
        internal ObexServiceSession(Privitix.BlueTools.Session session, ObexFolder rootFolder, ObexServiceType obexServiceType)
		{
            m_session = session;
            m_remoteDevice = m_session.RemoteDevice;
            m_rootFolder = rootFolder;
            // The ObexSession starts in the root folder and takes its connection ID from the
            // remote device's address hash.
            m_obexSession = new ObexSession(rootFolder, m_remoteDevice);
            m_stream = session.Stream;
            m_obexStream = new ObexStream();
            m_obexServiceType = obexServiceType;
            // Synchronized wrapper, because worker items on pool threads add replies while the
            // loop removes them.
            m_TxQueue = ArrayList.Synchronized(new ArrayList());
            m_PutGetWaiter = new AutoResetEvent(false);
		}

        /// <summary>
        /// Current Maximum Buffer size for given clients
        /// </summary>
        /// <value>
        /// ushort
        /// </value>
        private ushort MaximumClientBufferSize
        {
            set
            {
                m_iClientBuf = value;
            }
            get
            {
                return m_iClientBuf;
            }
        }

        /// <summary>
        /// Reads the sessions connection ID
        /// </summary>
        /// <value>
        /// int
        /// </value>
        internal int ConnectionID
        {
            get
            {
                // Comes from ObexSession, which derives it from the remote device address's hash
                // code at construction.
                return m_obexSession.ConnectionID;
            }
        }

        /// <summary>
        /// Returns the stream as last refreshed by m_process, or the session's stream if the loop
        /// has not run yet.
        /// </summary>
        internal Stream BlueToolsStream
        {
            get
            {
                return m_stream;
            }
        }

        #region internal functions

        /// <summary>
        /// Starts the initial processing thread
        /// </summary>
          internal void Start()
          {
              // Set before the work item is queued so that the loop's first condition check
              // passes.
              m_bConnected = true;
              ThreadPool.QueueUserWorkItem(new WaitCallback(m_IOThreadWrapper), ThreadStateObject.PROCESS);
          }

        #endregion

        /// <summary>
        /// Main function of the OBEX - Service.
        /// 
        /// An function to attach to a background thread that should
        /// process all OBEX-request messages and create
        /// the approppiate responses.
        /// </summary>
        private void m_process()
        {
            // The flag is checked only at the top of a pass, so a Shutdown takes effect after the
            // current read, dispatch and send have finished.
            while (m_bConnected)
            {
                //Check that theres got some data to be read.
                try
                {
                    // A null stream ends the loop silently, without raising an error event.
                    m_stream = m_session.Stream;
                    if (m_stream != null)
                    {
                        // Building an ObexMsg from the stream reads the next request; this is
                        // where the loop waits for the client.
                        m_currentRxMsg = new ObexMsg(m_stream, -1);
                    }
                    else
                    {
                        return;
                    }
                }
                catch (ObjectDisposedException)
                {
                    // A disposed stream ends the session and is reported through the error event.
                    m_handleAsynchronousError(ErrorCode.StreamError,"Object Disposed:" + m_obexSession.RemoteDevice.Name + " broke the obex stream");
                    return;
                }
                catch (EndOfStreamException)
                {
                    // The client closed the connection, which ends the session.
                    return;
                }
                catch (Exception exc)
                {
                    // Any other read failure is logged and the pass continues with no request; the
                    // send step below then sends a queued reply or reports an error.
                    m_currentRxMsg = null;
                    Console.WriteLine(exc.Message);
                }

                // When no request was read, dispatch is skipped but the send step still runs.
                if (m_currentRxMsg != null)
                {
                    if(debug)
                        Console.WriteLine("RX: " + m_currentRxMsg.StatusCode);
                    // Each case leaves at most one new reply on the queue; the send step below
                    // relies on that to have something to write.
                    switch (m_currentRxMsg.StatusCode)
                    {
                        // Without an abort handler nothing is queued, so this pass reaches the
                        // "Unknown system error" branch below.
                        case StatusCode.Abort:
                            if (OnAbortRequest != null)
                            {
                                switch (OnAbortRequest(m_obexSession))
                                {
                                    case Response.SUCCESS:
                                        {
                                            if(debug)
                                                Console.WriteLine("Aborting....");
                                            // Resetting the count makes the next PUT or GET start
                                            // a new transfer.
                                            m_packageCount = 0;

                                            if (m_obexStream != null)
                                            {
                                                // Flags the shared stream so that a running PUT or
                                                // GET handler can see the transfer was cancelled.
                                                m_obexStream.Abort = true;
                                            }

                                            m_TxQueue.Add(new ObexMsg(StatusCode.OkFinal));
                                            break;
                                        }
                                    // A denied abort queues no reply.
                                    case Response.DENIED:
                                        {
                                            break;
                                        }
                                    // Any result other than SUCCESS or DENIED still confirms the
                                    // abort, but leaves the stream and packet count as they are.
                                    default:
                                        {
                                            m_TxQueue.Add(new ObexMsg(StatusCode.OkFinal));
                                            break;
                                        }
                                }
                            }
                            break;
                        case StatusCode.Connect:
                            m_connectRequest();
                            break;
                        case StatusCode.Disconnect:
                            m_disconnectRequest();
                            break;
                        case StatusCode.SetPath:
                            m_setPathRequest();
                            break;
                        case StatusCode.GetPath:
                            // With a TYPE header, only the folder-listing type is served; any
                            // other type is answered NotImplemented.
                            if (m_currentRxMsg.HeaderExists(Header.TYPE))
                            {
                                // Equal length and equal bytes are both required by m_CompareTo.
                                if (m_CompareTo(m_currentRxMsg.GetHeader(Header.TYPE), FolderListingObject))
                                {
                                    m_getPathRequest();
                                }
                                else
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.NotImplemented));
                                }

                            }
                            else
                            {
                                // Without TYPE this is treated as an ordinary GET; continuation
                                // packets of a folder listing arrive this way and read the stream
                                // that m_getPathRequest filled.
                                m_getRequest();
                            }
                            break;
                        case StatusCode.Get:
                            m_getRequest();
                            break;

                        // Delete-coded requests share the PUT path; m_putRequest treats one with a
                        // BODY as the final packet of a transfer, and one without a BODY as a
                        // delete unless the service is Object Push.
                        case StatusCode.Delete:
                            m_putRequest();
                            break;

                        case StatusCode.Put:
                            m_putRequest();
                            break;

                        case StatusCode.Session:
                            m_TxQueue.Add(new ObexMsg(StatusCode.NotImplemented));
                            break;
                        default:
                            m_TxQueue.Add(new ObexMsg(StatusCode.NotImplemented));
                            break;
                    }
                }

                // Only the head of the queue is written per pass; replies that worker items add
                // wait for later passes.
                if (m_TxQueue.Count > 0 && m_stream != null)
                {
                    try
                    {
                        ObexMsg txMsg = (ObexMsg)m_TxQueue[0];
                        if(debug)
                            Console.WriteLine(this.m_iData + " bytes");
                        if(debug)
                            Console.WriteLine("Package no " + this.m_packageCount);

                        if(debug)
                            Console.WriteLine("TX: " + txMsg.StatusCode.ToString());


                        // The whole serialized message is written and flushed before it is
                        // removed, so a failed write leaves it at the head of the queue.
                        m_stream.Write(txMsg.GetBytes(), 0, txMsg.Size);
                        m_stream.Flush();
                        // Removal comes after a successful write only.
                        m_TxQueue.RemoveAt(0);

                    }
                    catch
                    {
                        // A write failure raises the error event, which ends the loop only if a
                        // handler is attached.
                        m_handleAsynchronousError(ErrorCode.StreamError,"Stream not open");
                    }
                }
                else if (m_stream == null)
                {
                    // Reached when the stream is null while the queue holds replies.
                    m_handleAsynchronousError(ErrorCode.StreamError,"Stream not open");
                }
                else
                {
                    // Reached when a pass produced no reply, such as an unhandled abort or a read
                    // failure; with an error handler attached this ends the session.
                    m_handleAsynchronousError(ErrorCode.StreamError, "Unknown system error");
                }
            }
        }

        #region Request Functions

        /// <summary>
        /// Handles Connect Requests
        /// </summary>
        private void m_connectRequest()
        {
            // The MAXBUF value arrives big-endian; for example, bytes 0x04 0x00 read little-endian
            // give 0x0004, and the swap restores 1024.
            byte[] maxbuf = m_currentRxMsg.GetHeader(Header.MAXBUF);
            MaximumClientBufferSize = this.m_WriteBigEndianUInt16(BitConverter.ToUInt16(maxbuf, 0));

            // The negotiated size is the smaller of the two maximums; a client offering 1024
            // against a larger local maximum leaves m_buffer at 1024.
            if (ObexService.MaxBufferSize < MaximumClientBufferSize)
            {
                m_buffer = ObexService.MaxBufferSize;
                m_obexSession.ClientBufferSize = ObexService.MaxBufferSize;

            }
            else
            {
                m_buffer = MaximumClientBufferSize;
                m_obexSession.ClientBufferSize = MaximumClientBufferSize;
            }

            if (OnConnectRequest != null)
            {
                switch (OnConnectRequest(m_obexSession))
                {
                    case Response.SUCCESS:
                        { 
                            byte[] target = m_currentRxMsg.GetHeader(Header.TARGET);
                            ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                            responseMsg.AddHeader(Header.FLAGS, new byte[1] {0x00});
                            responseMsg.AddHeader(Header.VERSION, new byte[1] {0x10});
                            // The reply advertises the local maximum, not the negotiated one,
                            // swapped to big-endian before BitConverter lays out its bytes.
                            responseMsg.AddHeader(Header.MAXBUF, BitConverter.GetBytes(m_WriteBigEndianUInt16(ObexService.MaxBufferSize)));
                            
                            // Only FTP replies carry a connection ID and echo the client's TARGET
                            // header back as WHO.
                            if (m_obexServiceType == ObexServiceType.ObexFTP)
                            {
                                responseMsg.AddHeader(Header.CONNID, BitConverter.GetBytes(m_obexSession.ConnectionID));
                                responseMsg.AddHeader(Header.WHO, target);
                            }
                            m_TxQueue.Add(responseMsg);
                         
                            break;
                        }
                    // Any result other than SUCCESS or DENIED queues no reply.
                    case Response.DENIED:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.Forbidden);
                            responseMsg.AddHeader(Header.FLAGS, new byte[1] { 0x00 });
                            responseMsg.AddHeader(Header.VERSION, new byte[1] {0x10});
                            m_TxQueue.Add(responseMsg);
                            
                            break;
                        }
                }
            }
            else
            {
                // The dispatch switch in m_process sits outside its try block, so the exception
                // thrown next leaves m_process.
                m_TxQueue.Add(new ObexMsg(StatusCode.InternalServerError));
                throw new NullReferenceException("No connection handler method");
            }
        }

        /// <summary>
        /// Handles Disconnect Requests
        /// </summary>
        private void m_disconnectRequest()
        {
            // With no disconnect handler nothing is queued and the session stays connected.
            if (OnDisconnectRequest != null)
            {
                switch (OnDisconnectRequest(m_obexSession))
                {
                    case Response.SUCCESS:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                            m_TxQueue.Add(responseMsg);
                            // The reply queued just above is still sent in this pass, because the
                            // send step runs before the loop condition is checked again.
                            m_bConnected = false;
                            break;
                        }
                    case Response.DENIED:
                        {
                            // A denied disconnect is answered with an Abort status and the loop
                            // keeps running.
                            ObexMsg responseMsg = new ObexMsg(StatusCode.Abort);
                            m_TxQueue.Add(responseMsg);
                            // If we are denied disconnection vi sets previous state (connected)
                            break;
                        }
                    // Any result besides SUCCESS and DENIED disconnects as SUCCESS does.
                    default:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                            m_TxQueue.Add(responseMsg);
                            m_bConnected = false;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Handles Set path Requests
        /// </summary>
        private void m_setPathRequest()
        {
            // Both handlers must be attached, or the request gets no reply at all.
            if (OnSetPathRequest != null && OnFolderCreateRequest != null)
            {
                // Only the first byte of the FLAGS header is examined.
                byte[] flags = m_currentRxMsg.GetHeader(Header.FLAGS);
                byte[] name = m_currentRxMsg.GetHeader(Header.NAME);

                // Flag values other than the three handled here queue no reply.
                switch (flags[0])
                {
                    case 0x00://Backup and Create
                        {
                            string folderName = m_decodeName(name);
                            // Names containing a slash or backslash, or made only of dots, are
                            // rejected before any folder object is built.
                            if (!m_isSingleName(folderName))
                            {
                                m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                                break;
                            }
                            // The new folder is placed under the current folder, whose full path
                            // m_childPath prefixes to the name.
                            ObexFolder folder = new ObexFolder(folderName,
                                m_childPath(folderName));
                            folder.ParrentFolder = m_obexSession.CurrentFolder;
                            
                            // Each Response maps to one status: SUCCESS and ACCEPTED give OkFinal,
                            // and unlisted results give Forbidden.
                            switch (OnFolderCreateRequest(m_obexSession, folder))
                            {
                                case Response.SUCCESS:
                                {
                                    ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                                    m_TxQueue.Add(responseMsg);
                                    break;
                                }
                                case Response.ACCEPTED:
                                {
                                    goto case Response.SUCCESS;
                                }
                                case Response.BAD_REQUEST:
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                                    break;
                                }
                                case Response.DENIED:
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                                    break;
                                }
                                case Response.REQUEST_TIME_OUT:
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.Timeout));
                                    break;
                                }
                                case Response.INTERNAL_SERVER_ERROR:
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.InternalServerError));
                                    break;
                                }
                                case Response.NOT_FOUND:
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.Notfound));
                                    break;
                                }
                                default:
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                                    break;
                                }
                            }
                            break;
                        }
                    case 0x02://Root folder
                        {
                            ObexFolder folder = null;
                            // An empty NAME selects the session's root folder; a non-empty one
                            // names a child of the current folder.
                            if (name.Length > 0)
                            {
                                string folderName = m_decodeName(name);
                                if (!m_isSingleName(folderName))
                                {
                                    m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                                    break;
                                }
                                folder = new ObexFolder(folderName,
                                    m_childPath(folderName));
                                folder.ParrentFolder = m_obexSession.CurrentFolder;
                            }
                            else
                            {
                                // The same root folder object given to the constructor, not a
                                // copy.
                                folder = m_rootFolder;
                            }
                            switch (OnSetPathRequest(m_obexSession, folder))
                            {
                                case Response.SUCCESS:
                                    {
                                        ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                                        m_TxQueue.Add(responseMsg);
                                        break;
                                    }
                                case Response.ACCEPTED:
                                    {
                                        goto case Response.SUCCESS;
                                    }
                                case Response.BAD_REQUEST:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                                        break;
                                    }
                                case Response.DENIED:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                                        break;
                                    }
                                case Response.REQUEST_TIME_OUT:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Timeout));
                                        break;
                                    }
                                case Response.INTERNAL_SERVER_ERROR:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.InternalServerError));
                                        break;
                                    }
                                case Response.NOT_FOUND:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Notfound));
                                        break;
                                    }
                                default:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                                        break;
                                    }
                            }
                            break;
                        }

                    case 0x03:// Up one level
                        {
                            ObexFolder folder = null;

                            // Here the whole NAME header is decoded, trailing null included, and
                            // the folder's path is the current folder's ShortPath rather than a
                            // child path.
                            if (m_currentRxMsg.HeaderExists(Header.NAME))
                            {
                                // Big-endian UTF-16 without a byte-order mark, the same encoding
                                // m_decodeName uses.
                                System.Text.UnicodeEncoding encode = new System.Text.UnicodeEncoding(true, false);
                                string folderName = encode.GetString(name, 0, name.Length);
                                if (folderName.Length > 0)
                                {
                                    folder = new ObexFolder(folderName,
                                        m_obexSession.CurrentFolder.ShortPath);
                                }
                                else
                                {
                                    // An empty name yields a folder with empty name and path.
                                    folder = new ObexFolder("", "");
                                }
                            }
                            else if(m_obexSession.CurrentFolder.ParrentFolder != null)
                            {
                                // Without a NAME header the session moves to the stored parent
                                // folder.
                                folder = m_obexSession.CurrentFolder.ParrentFolder;
                            }
                            else
                            {
                                // At the top of the tree, where no parent is stored, an empty
                                // folder is passed instead.
                                folder = new ObexFolder("","");
                            }

                            switch (OnSetPathRequest(m_obexSession, folder))
                            {
                                case Response.SUCCESS:
                                    {
                                        ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                                        m_TxQueue.Add(responseMsg);
                                        break;
                                    }
                                case Response.ACCEPTED:
                                    {
                                        goto case Response.SUCCESS;
                                    }
                                case Response.BAD_REQUEST:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                                        break;
                                    }
                                case Response.DENIED:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                                        break;
                                    }
                                case Response.REQUEST_TIME_OUT:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Timeout));
                                        break;
                                    }
                                case Response.INTERNAL_SERVER_ERROR:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.InternalServerError));
                                        break;
                                    }
                                case Response.NOT_FOUND:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Notfound));
                                        break;
                                    }
                                default:
                                    {
                                        m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                                        break;
                                    }
                            }
                            break;	
                        }
                }            
            }
        }

        /// <summary>
        /// Handles Get path Requests
        /// </summary>
        private void m_getPathRequest()
        {
            if (OnGetPathRequest != null)
            {    
                // The handler fills this empty content object; it is serialized only after the
                // handler returns.
                ObexFolderContent obexFolderContent = new ObexFolderContent();
              
                switch (OnGetPathRequest(m_obexSession, obexFolderContent))
                {
                    case Response.SUCCESS:
                        {
                            // A fresh stream replaces any left from an earlier transfer;
                            // continuation GETs in m_getRequest read from it.
                            m_obexStream = new ObexStream();
                            // Locking is turned off because the whole listing is written here,
                            // before any reader runs.
                            m_obexStream.EnableLocking = false;

                            byte[] buffer;

                            UTF8Encoding encoding = new UTF8Encoding();

                            try
                            {
                                // The listing is sent as the UTF-8 bytes of the XML document's
                                // inner XML.
                                buffer = encoding.GetBytes(obexFolderContent.ToXml().InnerXml);

                                m_obexStream.Flush();
                                m_obexStream.Write(buffer, 0, buffer.Length);                                                                  
                                m_obexStream.CloseStream();    
                            }
                            catch (Exception)
                            {
                                // A failure while building or writing the listing is answered as
                                // if the handler had denied it.
                                goto case Response.DENIED;
                            }

                            // This first reply carries only the total length and connection ID;
                            // body chunks follow in later packets.
                            ObexMsg responseMsg = new ObexMsg(StatusCode.ContinueFinal);
                            // The byte count is converted to UInt32 and swapped to big-endian; a
                            // 300-byte listing gives the bytes 0x00 0x00 0x01 0x2C.
                            responseMsg.AddHeader(Header.LENGTH, BitConverter.GetBytes(this.m_WriteBigEndianUInt32(Convert.ToUInt32(m_obexStream.Length))));
                            responseMsg.AddHeader(Header.CONNID, BitConverter.GetBytes(m_obexSession.ConnectionID));
                            // A nonzero count makes the next GET continuation read body data
                            // instead of sending another header packet.
                            m_packageCount++;                            
                            m_TxQueue.Add(responseMsg);
                            break;
                        }
               
                    case Response.ACCEPTED:
                        {
                            goto case Response.SUCCESS;
                        }
                    case Response.BAD_REQUEST:
                        {
                            m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                            break;
                        }
                    case Response.DENIED:
                        {
                            m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                            break;
                        }
                    case Response.REQUEST_TIME_OUT:
                        {
                            m_TxQueue.Add(new ObexMsg(StatusCode.Timeout));
                            break;
                        }
                    case Response.INTERNAL_SERVER_ERROR:
                        {
                            m_TxQueue.Add(new ObexMsg(StatusCode.InternalServerError));                          
                            break;
                        }
                    case Response.NOT_FOUND:
                        {
                            m_TxQueue.Add(new ObexMsg(StatusCode.Notfound));
                            break;
                        }
                    default:
                        {
                            m_TxQueue.Add(new ObexMsg(StatusCode.Forbidden));
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Handles Get Requests
        /// </summary>
        protected void m_getRequest()
        {
            // A NAME header starts a new transfer; without one, the request continues the transfer
            // already under way.
            if (m_currentRxMsg.HeaderExists(Header.NAME))
            {
                //extract filename
                string filename = m_decodeName(m_currentRxMsg.GetHeader(Header.NAME));
                // An unsafe name is rejected and the count is reset, so no transfer stays open.
                if (!m_isSingleName(filename))
                {
                    m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                    m_packageCount = 0;
                    return;
                }
                // The file path is built under the current folder of the session.
                m_obexFile = new ObexFile(filename,
                    m_childPath(filename));
                m_obexStream = new ObexStream();
                
                // The GET handler runs on a pool thread and fills m_obexStream while this loop
                // drains it.
                ThreadPool.QueueUserWorkItem(new WaitCallback(m_IOThreadWrapper), ThreadStateObject.GET);                
                // Zero forces the header packet below on this pass.
                m_packageCount = 0;
            }

            int read = 0;

            // Depends on a prior Connect having set m_buffer; with a 1024-byte buffer each body
            // chunk is 1017 bytes.
            byte[] outData = new byte[m_buffer-7];
            
            // On continuation packets the loop keeps reading until the stream returns data or a
            // negative value.
            if (m_packageCount != 0)
            {
                // Adding to read means a negative return ends the loop; with read at zero, read
                // plus a negative result stays negative.
                do
                {
                    read = read + m_obexStream.Read(outData, 0, outData.Length);
                }
                while (read == 0);
            }
            else
            {
                ObexMsg responseMsg = new ObexMsg(StatusCode.ContinueFinal);

                // A zero-length read whose result drives the checks below for this first packet.
                read = m_obexStream.Read(new byte[0], 0, 0);


                // LENGTH is sent only when the file reports a positive size.
                if(m_obexFile.Size > 0)
                {
                    uint fileLength = this.m_WriteBigEndianUInt32(Convert.ToUInt32(m_obexFile.Size));
                    byte[] buffer = BitConverter.GetBytes(fileLength);
                    responseMsg.AddHeader(Header.LENGTH, buffer);                
                }
                // The connection ID goes into every GET response packet.
                responseMsg.AddHeader(Header.CONNID, BitConverter.GetBytes(m_obexSession.ConnectionID));               
                              
                responseMsg.AddHeader(Header.BODY, new byte[0]);


                // If a worker item has already queued a reply, such as Notfound, the header packet
                // is not queued and the count stays at zero.
                if(m_TxQueue.Count == 0 )
                {
                    m_TxQueue.Add(responseMsg);
                    m_packageCount++;
                }
            }

            // A positive read sends exactly the bytes read, copied out of the larger chunk buffer.
            if (read > 0)
            {               
                byte[] data = m_arrayCopy(outData, 0, read);                
                
                ObexMsg responseMsg = new ObexMsg(StatusCode.ContinueFinal);
                responseMsg.AddHeader(Header.CONNID, BitConverter.GetBytes(m_obexSession.ConnectionID));
                m_iData += data.Length;
                responseMsg.AddHeader(Header.BODY, data);
                                              
                m_TxQueue.Add(responseMsg);
                m_packageCount++;
            }
            else if (m_obexStream.IsDone && read < 0)
            {
                // Once the stream is done and reports no more data, an empty end-of-body closes
                // the GET and both counters are reset.
                ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                responseMsg.AddHeader(Header.EOBODY, new byte[0]);
               
                m_TxQueue.Add(responseMsg);  
                m_packageCount = 0;
                m_iData = 0;
            }
        }

        /// <summary>
        /// Handles Put Requests
        /// </summary>
        protected void m_putRequest()
        {
            // A PUT without a NAME header uses this placeholder name.
            string filename = "no name";
            if (m_currentRxMsg.HeaderExists(Header.NAME))
            {
                //extract filename
                filename = m_decodeName(m_currentRxMsg.GetHeader(Header.NAME));
            }

            // The name check runs before either the delete or the put branch.
            if (!m_isSingleName(filename))
            {
                m_TxQueue.Add(new ObexMsg(StatusCode.BadRequest));
                return;
            }

            // A request with no BODY header is a delete request unless the service type is Object
            // Push.
            if ((!m_currentRxMsg.HeaderExists(Header.BODY)) && m_obexServiceType != ObexServiceType.ObexObjectPush)
            {
                    // With no delete handler attached, nothing is queued.
                    if(OnDeleteRequest != null)
                    {
                        ObexFolderItem folderItem = new ObexFolderItem(
                            filename,
                            m_childPath(filename));

                        // SUCCESS gives OkFinal, NOT_FOUND gives Notfound, INTERNAL_SERVER_ERROR
                        // gives InternalServerError, and every other result gives Forbidden.
                        switch (OnDeleteRequest(m_obexSession, folderItem))
                        {
                            case Response.SUCCESS:
                                ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                                m_TxQueue.Add(responseMsg);
                                break;
                            case Response.NOT_FOUND:
                                responseMsg = new ObexMsg(StatusCode.Notfound);
                                m_TxQueue.Add(responseMsg);
                                break;
                            case Response.INTERNAL_SERVER_ERROR:
                                responseMsg = new ObexMsg(StatusCode.InternalServerError);
                                m_TxQueue.Add(responseMsg);
                                break;
                            // DENIED shares the default branch.
                            case Response.DENIED:                            
                                default:
                                responseMsg = new ObexMsg(StatusCode.Forbidden);
                                m_TxQueue.Add(responseMsg);
                                break;

                                
                        }                            
                    }
            }
            else
            {                                
                // With no put handler attached, a PUT gets no reply.
                if (OnPutRequest != null)
                {
                    uint length = 0;

                    // An optional big-endian length header, stored on the file; it stays zero when
                    // absent.
                    if (m_currentRxMsg.HeaderExists(Header.LENGTH))
                    {
                        byte[] lenBytes = m_currentRxMsg.GetHeader(Header.LENGTH);
                        length = m_WriteBigEndianUInt32(BitConverter.ToUInt32(lenBytes, 0));
                    }

                    // Only the first packet of a transfer creates the stream and file and queues
                    // the worker item.
                    if (m_packageCount == 0)
                    {
                        m_obexStream = new ObexStream();
                        // The stream is marked not done so that the handler keeps reading until
                        // CloseStream.
                        m_obexStream.IsDone = false;
                        m_obexFile = new ObexFile(filename,
                        m_childPath(filename));
                        m_obexFile.Size = length;
                        if(debug)
                            Console.WriteLine("Starting thread");
                        // Reset before the worker item is queued, so that the final packet waits
                        // for this transfer's handler, not a previous one.
                        m_putHandled.Reset();
                        ThreadPool.QueueUserWorkItem(new WaitCallback(m_IOThreadWrapper), ThreadStateObject.PUT);                      
                    }
                    
                    // Packets without a BODY header add no data but still advance the transfer.
                    if (m_currentRxMsg.HeaderExists(Header.BODY))
                    {
                        byte[] data = m_currentRxMsg.GetHeader(Header.BODY);
                        if(debug)
                            this.m_iData = this.m_iData + data.Length;
                        // Each body chunk is appended to the shared stream, where the PUT handler
                        // reads it.
                        m_obexStream.Write(data, 0, data.Length);
                    }

                    // A Delete-coded message carrying data is treated as the last packet of the
                    // PUT.
                    if (m_currentRxMsg.StatusCode == StatusCode.Delete)
                    {
                        m_obexStream.CloseStream();
                        // Waits up to 30 seconds for the handler to finish before sending the
                        // final OkFinal; after a timeout the reply is sent anyway.
                        m_putHandled.WaitOne(30000, false);
                        m_packageCount = 0;
                        
                        ObexMsg responseMsg = new ObexMsg(StatusCode.OkFinal);
                        m_TxQueue.Add(responseMsg);
                        m_iData = 0;
                    }
                    else
                    {
                        // Every non-final packet is acknowledged with ContinueFinal.
                        m_packageCount++;
                        ObexMsg responseMsg = new ObexMsg(StatusCode.ContinueFinal);
                        m_TxQueue.Add(responseMsg);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Signature for the error event; the sender is the session object that raised it.
        /// </summary>
        internal delegate void ObexServiceErrorHandler(ObexSession obexSession, object sender, Exception exception);
        
        /// <summary>
        /// Delegates a connection answer to framework   
        /// </summary>
        /// <param name="obexSession"></param>
        /// <return>
        /// Response
        /// </return>
        internal delegate Response ObexServiceConnectionEventHandler(ObexSession obexSession);
        /// <summary>
        /// Raised by m_handleAsynchronousError; attaching a handler also makes those errors end the
        /// processing loop.
        /// </summary>
        internal event ObexServiceSession.ObexServiceErrorHandler OnOBEXServerException;
        /// <summary>
        /// Connect Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceConnectionEventHandler OnConnectRequest;
        /// <summary>
        /// Disconnect Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceConnectionEventHandler OnDisconnectRequest;

        /// <summary>
        /// An Abort request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceConnectionEventHandler OnAbortRequest;

        /// <summary>
        /// The handler receives the shared stream: for PUT it reads the incoming body from it, for
        /// GET it writes the outgoing body into it.
        /// </summary>
        internal delegate Response ObexServiceFileTransferEventHandler(ObexSession obexSession, ObexFile file, ObexStream outStream);
        /// <summary>
        /// Put Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceFileTransferEventHandler OnPutRequest;
        /// <summary>
        /// Get Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceFileTransferEventHandler OnGetRequest;
        /// <summary>
        /// Shared by set-path and folder-create requests; the folder passed in is built from the
        /// request's NAME header.
        /// </summary>
        internal delegate Response ObexServiceFolderModifyEventHandler(ObexSession obexSession, ObexFolder folder);
        /// <summary>
        /// Set path translates to for this framework a Folder modify
        /// Set Path Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceFolderModifyEventHandler OnSetPathRequest;
        /// <summary>
        /// Receives the item named in a body-less PUT, placed in the current folder.
        /// </summary>
        internal delegate Response ObexServiceDeleteEventHandler(ObexSession obexSession, ObexFolderItem foldrItem);
        /// <summary>
        /// Delegates a Delete request to framework
        /// </summary>
        internal event ObexServiceSession.ObexServiceDeleteEventHandler OnDeleteRequest;
        /// <summary>
        /// Folder Create Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceFolderModifyEventHandler OnFolderCreateRequest;
        /// <summary>
        /// The handler fills the given content object, which is then serialized as XML.
        /// </summary>
        internal delegate Response ObexServiceFolderTransferEventHandler(ObexSession obexSession, ObexFolderContent folderContent);
        /// <summary>
        /// Get Path Request function
        /// </summary>
        internal event ObexServiceSession.ObexServiceFolderTransferEventHandler OnGetPathRequest;

        internal virtual void Shutdown()
        {
            // Only clears the loop flag; the stream and worker items are left as they are.
            this.m_bConnected = false;
            if(debug)
                Console.WriteLine("Shuting down " + m_obexSession.RemoteDevice.Name);
        }
        
        private void m_handleAsynchronousError(ErrorCode errorCode, string message)
        {
            // Without a subscriber the error is dropped and the loop keeps running.
            if (OnOBEXServerException != null)
            {       
                // Cleared before the event is raised, so the loop ends after the current pass
                // whatever the handler does.
                m_bConnected = false;
                OnOBEXServerException(m_obexSession, this, new ObexException(errorCode, message));            
            }
        }

        /// <summary>
        /// Entry point for every pool work item; the state value chooses which job runs.
        /// </summary>
        private void m_IOThreadWrapper(object state)
        {                   
            lock (state)
            {
                if (state.Equals(ThreadStateObject.PUT))
                {
                    Response response;
                    try
                    {
                        // Runs the application's PUT handler against the file and stream set up by
                        // m_putRequest.
                        response = OnPutRequest(m_obexSession, m_obexFile, m_obexStream);
                    }
                    finally
                    {
                        // Set in finally so that m_putRequest's wait at the final packet is
                        // released even if the handler throws.
                        m_putHandled.Set();
                    }
                    // On failure the reply is queued from this pool thread and the stream is
                    // closed so that no more data is taken in.
                    switch (response)
                    {
                        case Response.SUCCESS:
                        {
                            if (debug)
                                Console.WriteLine("Thread in PUT ended");
                            break;
                        }
                        // NOT_FOUND gives Notfound; any other failure gives BadRequest.
                        case Response.NOT_FOUND:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.Notfound);
                            m_TxQueue.Add(responseMsg);
                            m_obexStream.CloseStream();
                            break;
                        }
                        // DENIED shares the default branch.
                        case Response.DENIED:
                        default:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.BadRequest);
                            m_TxQueue.Add(responseMsg);                           
                            m_obexStream.CloseStream();
                            break;
                        }
                    }
                }
                else if (state.Equals(ThreadStateObject.GET))
                {
                    // The GET handler fills m_obexStream while m_getRequest drains it in
                    // packet-sized chunks; its failure replies are queued from this thread, as for
                    // PUT.
                    switch (OnGetRequest(m_obexSession, m_obexFile, m_obexStream))
                    { 
                        case Response.SUCCESS:
                        {
                            if (debug)
                                Console.WriteLine("Thread in Get Ended \n\n\n");
                            break;
                        }
                        case Response.NOT_FOUND:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.Notfound);
                            m_TxQueue.Add(responseMsg);
                            m_obexStream.CloseStream();
                            break;
                        }
                        case Response.DENIED:
                        default:
                        {
                            ObexMsg responseMsg = new ObexMsg(StatusCode.BadRequest);
                            m_TxQueue.Add(responseMsg);
                            m_obexStream.CloseStream();
                            break;
                        }
                    }
                }
                else if (state.Equals(ThreadStateObject.PROCESS))
                {
                    // syncObject stops a second PROCESS work item for the same session from
                    // running the loop alongside the first.
                    lock (syncObject)
                    {
                        m_process();
                    }
                }
            }
        }

        #region Helper functions

        /// <summary>
        /// Swaps the two bytes on little-endian hosts; the swap is its own inverse, so it both
        /// encodes and decodes big-endian values.
        /// </summary>
        private ushort m_WriteBigEndianUInt16(ushort value)
        {
            if (BitConverter.IsLittleEndian)
            {
                // For example, 0x1234 becomes 0x3412.
                return (ushort)((value >> 8) | ((value << 8) & 0xFFFF));
            }
            else
            {
                return value;
            }
        }

        /// <summary>
        /// Reverses the four bytes on little-endian hosts and leaves the value as it is on
        /// big-endian ones.
        /// </summary>
        private uint m_WriteBigEndianUInt32(uint value)
        {
            if (BitConverter.IsLittleEndian)
            {
                // For example, 0x11223344 becomes 0x44332211.
                return (uint)(((value << 24) & (uint)0xFF000000) |
                              ((value << 8) & (uint)0x00FF0000) |
                              ((value >> 8) & (uint)0x0000FF00) |
                              ((value >> 24) & (uint)0x000000FF));
            }
            else
            {
                return value;
            }
        }

        /// <summary>
        /// True only when both arrays have the same length and equal bytes at every index.
        /// </summary>
        private bool m_CompareTo(byte[] arr1, byte[] arr2)
        {
            // The length check comes first, so arrays of different sizes are never indexed past
            // their end.
            if (arr1.Length != arr2.Length)
            {
                return false;
            }
            else
            {
                for (int cnt = 0; cnt < arr1.Length; cnt++)
                {
                    if (arr1[cnt] != arr2[cnt])
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Prefixes a two-byte big-endian length that counts itself; a 5-byte array gives the bytes
        /// 0x00 0x07 followed by the array, seven bytes in all.
        /// </summary>
        private byte[] m_addHeaderLength(byte[] array)
        {
            // Convert.ToUInt16 throws OverflowException when array.Length plus two exceeds 65535.
            byte[] len = BitConverter.GetBytes(m_WriteBigEndianUInt16(Convert.ToUInt16(array.Length + 2)));

            byte[] retVal = new byte[array.Length + len.Length];
            len.CopyTo(retVal, 0);
            array.CopyTo(retVal, len.Length);
            return retVal;
        }

        /// <summary>A NAME header's text: UTF-16 big-endian without its closing null.</summary>
        private static string m_decodeName(byte[] name)
        {
            // Requires at least two bytes; for example, 0x00 0x41 0x00 0x00 decodes to "A".
            return new System.Text.UnicodeEncoding(true, false).GetString(name, 0, name.Length - 2);
        }

        /// <summary>The path of an item named in the current folder.</summary>
        private string m_childPath(string name)
        {
            // For example, a current path of root and a name of a.txt give root, then the platform
            // separator, then a.txt.
            return m_obexSession.CurrentFolder.Path + System.IO.Path.DirectorySeparatorChar + name;
        }

        private bool m_isSingleName(string name)
        {
            // Any slash or backslash is rejected, so a name can never reach outside the current
            // folder.
            if (name.IndexOf('\\') >= 0 || name.IndexOf('/') >= 0)
            {
                return false;
            }
            // Trailing nulls and spaces are ignored before the dot check.
            string trimmed = name.TrimEnd('\0', ' ');
            // An empty name passes, and so does any name with a character other than a dot; ".",
            // ".." and ".. " all fail.
            return trimmed.Length == 0 || trimmed.Trim('.').Length > 0;
        }

        /// <summary>
        /// Copies count bytes starting at offset into a new array; indexing throws if offset plus
        /// count runs past the source array.
        /// </summary>
        private byte[] m_arrayCopy(byte[] array, int offset, int count)
        {
            byte[] data = new byte[count];

            for (int cnt = 0; cnt < count; cnt++)
            {
                data[cnt] = array[offset + cnt];
            }

            return data;
        }
        #endregion

        private static AutoResetEvent m_PutGetWaiter = null;


		#endregion
	}
}
