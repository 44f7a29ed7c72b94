    #region Using Directives

using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.Threading;

#endregion

namespace Privitix.Protocols.Obex.FTPClient
{
	/// <summary>
	/// FileBrowser is a browser on the remote device used to send and receive
	/// files and folders from the remote device.
	/// 
	/// It uses the Obex FTP service to communicate with the remote device.
	/// </summary>
	public class FileBrowser
	{
        #region Events

        #region Connect/Disconnect

        /// <summary>
        /// Begin with connect to the remote device.
        /// </summary>
        public event ObexEventHandler ConnectBegin;

        /// <summary>
        /// END with connect to the remote device.
        /// </summary>
        public event ObexEventHandler ConnectEnd;

        /// <summary>
        /// Begin disconnect from remote device.
        /// </summary>
        public event ObexEventHandler DisconnectBegin;

        /// <summary>
        /// Complete disconnect from remote device.
        /// </summary>
        public event ObexEventHandler DisconnectEnd;

        #endregion

        #region PutFile

        /// <summary>
        /// Begin copy to remote device.
        /// </summary>
        public event ObexEventHandler PutFileBegin;

        /// <summary>
        /// End copy to remote device.
        /// </summary>
        public event ObexEventHandler PutFileEnd;

        /// <summary>
        /// File copy to remote device in progress.
        /// </summary>
        public event ObexEventHandler PutFileProgress;

        #endregion

        #region GetFile

        /// <summary>
        /// Begin copying file from remote device.
        /// </summary>
        public event ObexEventHandler GetFileBegin;

        /// <summary>
        /// End copying file from remote device.
        /// </summary>
        public event ObexEventHandler GetFileEnd;

        /// <summary>
        /// Copying file from remote device in progress.
        /// </summary>
        public event ObexEventHandler GetFileProgress;

        #endregion

        #region CreateDirectory

        /// <summary>
        /// Begin create folder on remote device.
        /// </summary>
        public event ObexEventHandler CreateDirectoryStart;

        /// <summary>
        /// End create folder on remote device.
        /// </summary>
        public event ObexEventHandler CreateDirectoryEnd;

        #endregion

        #region Delete

        /// <summary>
        /// Begin delete file or folder on the remote device.
        /// </summary>
        public event ObexEventHandler DeleteBegin;

        /// <summary>
        /// End delete file or folder on the remote device.
        /// </summary>
        public event ObexEventHandler DeleteEnd;

        #endregion

        #region SetPath

        /// <summary>
        /// Begin set current folder on the remote device.
        /// </summary>
        public event ObexEventHandler SetPathBegin;

        /// <summary>
        /// End set current folder on the remote device.
        /// </summary>
        public event ObexEventHandler SetPathEnd;

        #endregion

        #region FileFolder

        /// <summary>
        /// Begin get file or folder list in current folder on the remote device.
        /// </summary>
        public event ObexEventHandler GetPathBegin;

        /// <summary>
        /// End get file or folder list in current folder on the remote device.
        /// </summary>
        public event ObexEventHandler GetPathEnd;
        
        #endregion

        #region Error

        /// <summary>
        /// Pass internal error to the main application.
        /// </summary>
        public event ObexEventHandler Error;

        #endregion

        #endregion

        #region Member Variables

		/// <summary>
		/// All FileFolder objects listed in the current folder on the remote device.
		/// </summary>
		private FileFolderList m_ArrayFileFolderList		= new FileFolderList();

		/// <summary>
		/// Form that uses the FileBrowser class.
		/// </summary>
		private Control m_ControlParent				        = null;

        /// <summary>
        /// Maximum value of buffer that can be sent over the air.
        /// </summary>
		private ushort m_iServerBuf                         = 255;

        /// <summary>
        /// Timeout in milliseconds that the reading methods waits for incoming
        /// data. When reaching the timeout it throws an exception.
        /// </summary>
        private int m_iTimeout                              = -1;

        /// <summary>
        /// Variable indicates if we have setup a connection or not.
        /// </summary>
        private bool m_boolConnected                        = false;

        /// <summary>
        /// One byte, unique ID for each master connection, that are returned
        /// to us from the remote device in Obex.OperationConnect.
        /// </summary>
        private byte[] m_byteArrayConnID                    = null;

        /// <summary>
        /// Indicates whether we have successfully established a connection
        /// to a remote Obex service.
        /// </summary>
        private ErrorCode m_errorConnError                  = ErrorCode.NoError;

        /// <summary>
        /// Indicates if a sendfile operation should be aborted.
        /// </summary>
        private bool m_boolAborted                          = false;

        /// <summary>
        /// Used to synchronize read/write operations on the FolderFileList list.
        /// </summary>
        private object m_objectSynchronizeFileFolder        = new object();

        /// <summary>
        /// Used to synchronize read/write operations on the m_errorConnError variable.
        /// </summary>
        private object m_objectSynchronizeError				= new object();

        /// <summary>
        /// Used to synchronize read/write operations on the m_boolCopying variable.
        /// </summary>
        private object m_objectSynchronizeCopy				= new object();

        /// <summary>
        /// Used to synchronize read/write operations on the m_boolConnected variable.
        /// </summary>
        private object m_objectSynchronizeConnect			= new object();

        /// <summary>
        /// Used to synchronize read/write operations on the m_controlParent variable.
        /// </summary>
        private object m_objectSynchronizeParent			= new object();

        /// <summary>
        /// Used to synchronize read/write operations on the m_boolAborted variable.
        /// </summary>
        private object m_objectSynchronizeAborted			= new object();

        /// <summary>
        /// Used to synchronize read/write operations on the m_iTimeout variable.
        /// </summary>
        private object m_objectSynchronizeTimeout			= new object();

        /// <summary>
        /// The queue of event dispatchers and corresponding methods called
        /// in the worker thread.
        /// </summary>
        internal EventQueue m_QueueEventQueue               = null;

        #endregion

        #region Constructor

        /// <summary>
        /// Create an instance of the FileBrowser class, for use in a browse
        /// of remote device situation.
        /// Synchronous operation.
        /// This constructor is used parallel with the synchronous methods.
        /// </summary>
        public FileBrowser()
		{
            // Each browser owns its own queue, which calls back into this instance on its worker
            // thread.
            m_QueueEventQueue				        = new EventQueue(this);
		}
        
        #endregion

        #region Properties

        /// <summary>
        /// Gets and sets the form that the events will be passed to as 
        /// different window messages.
        /// </summary>
        public Control Parent
        {
            get
            {
                lock(m_objectSynchronizeParent)
                { return m_ControlParent; }
            }

            set
            {
                lock(m_objectSynchronizeParent)
                { m_ControlParent = value; }
            }
        }

        /// <summary>
        /// Get and set the timeout value in milliseconds.
        /// The value is if a message is not received at specified period of time the 
        /// read function will return -1 if set to 0 that means infinite timeout value
        /// It uses the ReadTimeout property of NetworkStream to set the timeout.
        /// For more information please go to http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpref/html/frlrfsystemnetsocketsnetworkstreamclassreadtimeouttopic.asp
        /// </summary>
        public int Timeout
        {
            get
            {
                lock(m_objectSynchronizeTimeout)
                { return m_iTimeout; }
            }

            set
            {
                lock(m_objectSynchronizeTimeout)
                { m_iTimeout = value; }
            }
        }

        /// <summary>
        /// Indicates whether there are any operation pending (including
        /// the one that may currently be executing).
        /// <example>
        /// false = there are no pending operations
        /// true = 1 or more pending operations (including the one that might currently be executing)
        /// </example>
        /// </summary>
        public bool Busy
		{
			get
			{
                // The queue object itself serves as the lock for reading its Busy state.
                lock(m_QueueEventQueue)
				{ return m_QueueEventQueue.Busy; }
			}
		}

        /// <summary>
        /// Indicates whether a connection to remote sdevice is setup or not.
        /// </summary>
		public bool Connected
		{
			get
			{
                lock(m_objectSynchronizeConnect)
                { return m_boolConnected; }
			}
		}

        /// <summary>
        /// Marks the connection as lost when set to true.
        /// </summary>
		private bool ConnectionError
		{
			// Setting this to true clears the connected flag, and setting it to false sets it.
			set
			{
                lock(m_objectSynchronizeConnect)
                { m_boolConnected = !value; }
			}
		}

        /// <summary>
        /// Get a list of FileFolder objects.
        /// The FileFolder list will be empty until the GetCurrentDirecoty()
        /// method has been called and successfully finished.
        /// </summary>
		public FileFolderList Items
		{
			get
			{ return m_ArrayFileFolderList; }
		}

        /// <summary>
        /// Used to monitor if a connection could be established with
        /// different kinds of errorcodes provided.
        /// </summary>
        private ErrorCode ErrorStatus
        {
            get
            {
                lock(m_objectSynchronizeError)
                { return m_errorConnError; }
            }

            set
            {
                lock(m_objectSynchronizeError)
                { m_errorConnError = value; }
            }
        }

        /// <summary>
        /// Indicates whether the current operation should be aborted.
        /// </summary>
        private bool Aborted
        {
            get
            { lock(m_objectSynchronizeAborted) { return m_boolAborted; } }
            set
            { lock(m_objectSynchronizeAborted) { m_boolAborted = value; } }
        }

        /// <summary>
        /// Gets and set the server maximum buffer size.
        /// </summary>
        internal ushort MaximumBufferSize
        {
            set { m_iServerBuf = value; }
            get { return m_iServerBuf; }
        }

        #endregion

        #region Synchronous functions

        /// <summary>
        /// Connects to remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <exception cref="ObexAlreadyConnectedException">Thrown if the 
        /// object already is connected to remote device. Disconnect first.</exception> 
        /// <exception cref="ObexForbiddenErrorException">Thrown if we do not have enough 
        /// permissions to connect to the remote Obex service.</exception>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        /// <exception cref="ObexUnableToConnectException">Thrown if we are unable to connect to the remote Obex service.</exception> 
        /// <exception cref="ObexWrongServiceException">Thrown if we connected
        ///  to a Obex service, but it is different from the Obex service
        ///  we where intending to interract with.
        /// </exception>
        public void Connect(Stream obexStream)
        {
            // Passing true makes the worker throw exceptions instead of raising Error events.
            this.m_QueueEventQueue.Enqueue(
                StatusCode.Connect,
                new object[] { obexStream },
                true);
        }

        /// <summary>
        /// Disconnects files from remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        public void Disconnect()
		{
            this.m_QueueEventQueue.Enqueue(
                StatusCode.Disconnect,
                new object[0],
                true);
		}

        /// <summary>
        /// Deletes specified file or empty directory on remote device.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="filename">
        /// Name of file or directory to delete.
        /// </param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        public void Delete(string filename)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.Delete,
                new object[] { filename },
                true);
        }

        /// <summary>
        /// Set current directory on the remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="path">Name of new current folder. 
        /// Use .. to move up one step.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        public void SetPath(string path)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.SetPath,
                new object[] { path },
                true);
		}

        /// <summary>
        /// Creates a new folder in the current directory on the remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="path">
        /// Name of the new to be created.
        /// </param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        public void CreateDirectory(string path)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.CreateDirectory,
                new object[] { path },
                true);
		}

        /// <summary>
        /// Gets a list of files and folders in current directory on the remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        public void GetPath()
		{
            this.m_QueueEventQueue.Enqueue(
                StatusCode.GetPath,
                new object[0],
                true);
		}

        /// <summary>
        /// Send file to remote Obex Service.
        /// This is the Synchronous version that block the thread and use the
        /// same <see cref="Stream"/> as the caller of the method.
        /// </summary>
        /// <param name="input">
        /// Open Stream to send.
        /// </param>
        /// <param name="remotename">
        /// The name that the file will have on the remote device.
        /// </param>
        public void PutFile(Stream input, string remotename)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.PutFile,
                new object[] { input, remotename },
                true);
        }

        /// <summary>
        /// Get file from remote Obex Service.
        /// This is the Synchronous version that block the thread and use the same
        /// <see cref="Stream"/> reference as the caller of the method.
        /// </summary>
        /// <param name="output">
        /// An open stream to write the received file to.
        /// </param>
        /// <param name="remotename">
        /// The name of the file to get from the remote device.
        /// </param>
        public void GetFile(Stream output, string remotename)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.GetFile,
                new object[] { output, remotename },
                true);
        }

        /// <summary>
        /// Aborts a connection with the remote device. Use this method only
        /// when disconnecting a SendFile() or GetFile() operation.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        public void Abort()
        { Aborted = true; }
        #endregion

        #region Asynchronous functions

        /// <summary>
        /// Connects to remote Obex service.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        /// <param name="obexstream">
        /// An open <see cref="System.IO.Stream"/> that will be used for
        /// communicating with the remote Obex device.
        /// </param>
        public void ConnectAsync(Stream obexstream)
        {
            // Passing false reports failures through the Error event instead of throwing.
            this.m_QueueEventQueue.Enqueue(
                StatusCode.Connect,
                new object[] { obexstream },
                false);
        }

        /// <summary>
        /// Disconnects files from remote Obex service.
        /// This is the Asynchronous version that does not block the 
        /// calling thread.
        /// </summary>
        public void DisconnectAsync()
		{
            this.m_QueueEventQueue.Enqueue(
                StatusCode.Disconnect,
                new object[0],
                false);
		}
        
        /// <summary>
        /// Deletes specified file or empty directory on remote device.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        /// <param name="filename">
        /// Name of file or directory to delete.
        /// </param>
        public void DeleteAsync(string filename)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.Delete,
                new object[] { filename },
                false);
        }

        /// <summary>
        /// Sets current directory on the remote Obex service.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        /// <param name="path">Name of new current folder. 
        /// Use .. to move up one step.</param>
        public void SetPathAsync(string path)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.SetPath,
                new object[] { path },
                false);
        }

        /// <summary>
        /// Gets a list of files and folders in current directory on the remote Obex service.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        public void GetPathAsync()
		{
            this.m_QueueEventQueue.Enqueue(
                StatusCode.GetPath,
                new object[0],
                false);
		}

        /// <summary>
        /// Creates a new folder in the current directory on the remote Obex service.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        /// <param name="path">
        /// Name of the new to be created.
        /// </param>
        public void CreateDirectoryAsync(string path)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.CreateDirectory,
                new object[] { path },
                false);
		}

        /// <summary>
        /// Send file to remote Obex Service.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        /// <param name="input">
        /// Open stream to send.
        /// </param>
        /// <param name="remotename">
        /// The name that the file will have on the remote device.
        /// </param>
        public void PutFileAsync(Stream input, string remotename)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.PutFile,
                new object[] { input, remotename },
                false);
        }

        /// <summary>
        /// Get file from remote Obex Service.
        /// This is the Asynchronous version that does not block the thread.
        /// </summary>
        /// <param name="output">
        /// An open stream to write the received file to.
        /// </param>
        /// <param name="remotename">
        /// The name of the file to get from the remote device.
        /// </param>
        public void GetFileAsync(Stream output, string remotename)
        {
            this.m_QueueEventQueue.Enqueue(
                StatusCode.GetFile,
                new object[] { output, remotename },
                false);
        }

        #endregion

        #region Event methods

        /// <summary>
        /// Help-method that invokes the correct thread to forward the event to,
        /// depending on if they form handle is available or not.
        /// </summary>
        /// <param name="eventDispatcher"></param>
        private void CommonInvoke(
            EventDispatcher eventDispatcher)
        {
            // Invoke runs the dispatcher on the thread that owns Parent. Any exception, for
            // example from a control whose handle is gone, is swallowed, so the event is silently
            // dropped rather than failing the worker.
            try{ Parent.Invoke(new EventHandler(eventDispatcher.Dispatch)); }
            catch (Exception) {}
        }

        /// <summary>
        /// Raises the ConnectBegin event.
        /// </summary>
        protected virtual void OnConnectBegin()
        {
            // System event handler's invoke is thread safe, while the sytem queue isn't thus
            // check first if we got a windows handle to push the event to.
            if(this.ConnectBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(ConnectBegin, new ObexEventArgs(EventType.ConnectBegin));
                CommonInvoke(argsDispatcher);
            }
            else if(this.ConnectBegin != null)
                this.ConnectBegin(this, new ObexEventArgs(EventType.ConnectBegin));
        }

        /// <summary>
        /// Raises the ConnectEnd event.
        /// </summary>
        protected virtual void OnConnectEnd()
        {
            if(this.ConnectEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(ConnectEnd, new ObexEventArgs(EventType.ConnectEnd));
                CommonInvoke(argsDispatcher);
            }
            else if(this.ConnectEnd != null)
                this.ConnectEnd(this, new ObexEventArgs(EventType.ConnectEnd));
        }

        /// <summary>
        /// Raises the DisconnectBegin event.
        /// </summary>
        protected virtual void OnDisconnectBegin()
        {
            if(this.DisconnectBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(DisconnectBegin, new ObexEventArgs(EventType.DisconnectBegin));
                CommonInvoke(argsDispatcher);
            }
            else if(this.DisconnectBegin != null)
                this.DisconnectBegin(this, new ObexEventArgs(EventType.DisconnectBegin));
        }

        /// <summary>
        /// Raises the DisconnectEnd event.
        /// </summary>
        protected virtual void OnDisconnectEnd()
        {
            if(this.DisconnectEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(DisconnectEnd, new ObexEventArgs(EventType.DisconnectEnd));
                CommonInvoke(argsDispatcher);
            }
            else if(this.DisconnectEnd != null)
                this.DisconnectEnd(this, new ObexEventArgs(EventType.DisconnectEnd));
        }

        /// <summary>
        /// Raises the PutFileBegin event.
        /// </summary>
        protected virtual void OnPutFileBegin(long position, long length, Stream input)
        {
            if(this.PutFileBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(PutFileBegin, new ObexCopyEventArgs(EventType.PutFileBegin,position, length, input));
                CommonInvoke(argsDispatcher);
            }
            else if(this.PutFileBegin != null)
                this.PutFileBegin(this, new ObexCopyEventArgs(EventType.PutFileBegin,position, length, input));
        }

        /// <summary>
        /// Raises the PutFileEnd event.
        /// </summary>
        protected virtual void OnPutFileEnd(long position, long length, Stream input)
        {
            if(this.PutFileEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(PutFileEnd, new ObexCopyEventArgs(EventType.PutFileEnd,position, length, input));
                CommonInvoke(argsDispatcher);
            }
            else if(this.PutFileEnd != null) 
                this.PutFileEnd(this, new ObexCopyEventArgs(EventType.PutFileEnd,position, length, input));
        }

        /// <summary>
        /// Raises the GetFileBegin event.
        /// </summary>
        protected virtual void OnGetFileBegin(long position, long length, Stream output)
        {
            if(this.GetFileBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(GetFileBegin, new ObexCopyEventArgs(EventType.GetFileBegin,position, length, output));
                CommonInvoke(argsDispatcher);
            }
            else if(this.GetFileBegin != null)
                this.GetFileBegin(this, new ObexCopyEventArgs(EventType.GetFileBegin,position, length, output));
        }

        /// <summary>
        /// Raises the GetFileEnd event.
        /// </summary>
        protected virtual void OnGetFileEnd(long position, long length, Stream output)
        {
            if(this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(GetFileEnd, new ObexCopyEventArgs(EventType.GetFileEnd,position,length,output));
                CommonInvoke(argsDispatcher);
            }
            else if(this.GetFileEnd != null)
                this.GetFileEnd(this, new ObexCopyEventArgs(EventType.GetFileEnd,position,length,output));
        }

        /// <summary>
        /// Raises the DeleteBegin event.
        /// </summary>
        protected virtual void OnDeleteBegin()
        {
            if(this.DeleteBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(DeleteBegin, new ObexEventArgs(EventType.DeleteBegin));
                CommonInvoke(argsDispatcher);
            }
            else if(this.DeleteBegin != null)
                this.DeleteBegin(this, new ObexEventArgs(EventType.DeleteBegin));
        }

        /// <summary>
        /// Raises the DeleteEnd event.
        /// </summary>
        protected virtual void OnDeleteEnd()
        {
            if(this.DeleteEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(DeleteEnd, new ObexEventArgs(EventType.DeleteEnd));
                CommonInvoke(argsDispatcher);
            }
            else if(this.DeleteEnd != null)
                this.DeleteEnd(this, new ObexEventArgs(EventType.DeleteEnd));
        }       

        /// <summary>
        /// Raises the PutFileProgress event.
        /// </summary>
        protected virtual void OnPutFileProgress(long position, long length, Stream input)
        {
            if(this.PutFileProgress != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(PutFileProgress, new ObexCopyEventArgs(EventType.PutFileProgress,position, length, input));
                CommonInvoke(argsDispatcher);
            }
            else if(this.PutFileProgress != null)
                this.PutFileProgress(this, new ObexCopyEventArgs(EventType.PutFileProgress,position, length, input));
        }

        /// <summary>
        /// Raises the GetFileProgress event.
        /// </summary>
        protected virtual void OnGetFileProgress(long position, long length, Stream output)
        {
            if(this.GetFileProgress != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(GetFileProgress, new ObexCopyEventArgs(EventType.GetFileProgress , position, length, output));
                CommonInvoke(argsDispatcher);
            }
            else if(this.GetFileProgress != null)
                this.GetFileProgress(this, new ObexCopyEventArgs(EventType.GetFileProgress , position, length, output));
        }

        /// <summary>
        /// Raises the SetPathBegin event.
        /// </summary>
        protected virtual void OnSetPathBegin()
        {
            if(this.SetPathBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(SetPathBegin, new ObexEventArgs(EventType.SetPathBegin));
                CommonInvoke(argsDispatcher);
            }
            else if(this.SetPathBegin != null)
                this.SetPathBegin(this, new ObexEventArgs(EventType.SetPathBegin));
        }

        /// <summary>
        /// Raises the SetPathEnd event.
        /// </summary>
        protected virtual void OnSetPathEnd()
        {
            if(this.SetPathEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(SetPathEnd, new ObexEventArgs(EventType.SetPathEnd));
                CommonInvoke(argsDispatcher);
            }
            else if(this.SetPathEnd != null)
                this.SetPathEnd(this, new ObexEventArgs(EventType.SetPathEnd));
        }

        /// <summary>
        /// Raises the CreateDirectoryStart event.
        /// </summary>
        protected virtual void OnCreateDirectoryStart()
        {
            if(this.CreateDirectoryStart != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(CreateDirectoryStart, new ObexEventArgs(EventType.CreateDirectoryStart));
                CommonInvoke(argsDispatcher);
            }
            else if(this.CreateDirectoryStart != null)
                this.CreateDirectoryStart(this, new ObexEventArgs(EventType.CreateDirectoryStart));
        }

        /// <summary>
        /// Raises the CreateDirectoryEnd event.
        /// </summary>
        protected virtual void OnCreateDirectoryEnd()
        {
            if(this.CreateDirectoryEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(CreateDirectoryEnd, new ObexEventArgs(EventType.CreateDirectoryEnd));
                CommonInvoke(argsDispatcher);
            }
            else if(this.CreateDirectoryEnd != null)
                this.CreateDirectoryEnd(this, new ObexEventArgs(EventType.CreateDirectoryEnd));
        }

        /// <summary>
        /// Raises the GetPathBegin event.
        /// </summary>
        protected virtual void OnGetPathBegin()
        {
            if(this.GetPathBegin != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(GetPathBegin, new ObexEventArgs(EventType.GetPathBegin));
                CommonInvoke(argsDispatcher);
            }
            else if(this.GetPathBegin != null)
                this.GetPathBegin(this, new ObexEventArgs(EventType.GetPathBegin));
        }

        /// <summary>
        /// Raises the GetPathEnd event.
        /// </summary>
        protected virtual void OnGetPathEnd()
        {
            if(this.GetPathEnd != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(GetPathEnd, new ObexEventArgs(EventType.GetPathEnd));
                CommonInvoke(argsDispatcher);
            }
            else if(this.GetPathEnd != null)
                this.GetPathEnd(this, new ObexEventArgs(EventType.GetPathEnd));
        }

        /// <summary>
        /// Raises the Error event.
        /// </summary>
        protected virtual void OnError(ErrorCode errorCode, string errorMessage, Exception exc)
        {
            if(this.Error != null && this.Parent != null)
            {
                EventDispatcher argsDispatcher = new EventDispatcher(Error, new ObexErrorEventArgs(errorCode, errorMessage, exc));
                CommonInvoke(argsDispatcher);
            }
            else if(this.Error != null)
                this.Error(this, new ObexErrorEventArgs(errorCode, errorMessage, exc));
        }
        #endregion

        #region Methods called from Message Thread
        /// <summary>
        /// Processes commands sent from the
        /// public methods in the class.
        /// </summary>
        /// <param name="commandCode">Command code of operation to perform.</param>
        /// <param name="objectParam">Command one or more objects in array.</param>
        /// <param name="synchronous">Used to determine if the operation is synchronous
        ///  and must throw an exception or if it should notify all events.
        /// </param>
        internal void pushCommand(
            StatusCode commandCode,
            object[] objectParam,
            bool synchronous)
        {
            // Queue the command for the worker thread.
            m_QueueEventQueue.Enqueue(commandCode, objectParam, synchronous);
        }

        /// <summary>
        /// Connects to remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <exception cref="ObexAlreadyConnectedException">Thrown if the 
        /// object already is connected to remote device. Disconnect first.</exception> 
        /// <exception cref="ObexForbiddenErrorException">Thrown if we do not have enough 
        /// permissions to connect to the remote Obex service.</exception>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        /// <exception cref="ObexUnableToConnectException">Thrown if we are unable to connect to the remote Obex service.</exception> 
        /// <exception cref="ObexWrongServiceException">Thrown if we connected
        ///  to a Obex service, but it is different from the Obex service
        ///  we where intending to interract with.
        /// </exception>
        internal void ConnectToObexServer(Stream streamObex, bool synchronous)
        {
            // The error state is reset first. Every later step runs only while ErrorStatus stays
            // NoError, and m_handleAsynchronousError changes it.
            ErrorStatus = ErrorCode.NoError;
            // We need a stream to talk over!
            if(streamObex == null)
            {
                if(!synchronous)
                {
                    ArgumentNullException exc = new ArgumentNullException();
                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                }
                else
                {
                    throw new ArgumentNullException();
                }
            }

            OnConnectBegin();

            // In asynchronous mode a null stream has already set SystemError, so this branch is
            // skipped and NoConnection is reported as well.
            if(ErrorStatus == ErrorCode.NoError)            
            {
                // Prepare the Obex Connection package
                ObexMsg msgPack = new ObexMsg(StatusCode.Connect);
                // Add the target are (Folder Browser)
                msgPack.AddHeader(Header.OBEXVERSION,new byte[]{0x10});
                msgPack.AddHeader(Header.FLAGS,new byte[]{0x00});
                msgPack.AddHeader(Header.MAXBUF,new byte[]{0xFF,0xFF});
                msgPack.AddHeader(Header.TARGET, new byte[]{0x00, 0x13, 0xF9, 0xEC, 0x7B, 0xC4, 
                                                            0x95, 0x3C, 0x11, 0xD2, 0x98, 0x4E, 
                                                            0x52, 0x54, 0x00, 0xDC, 0x9E, 0x09});

                bool eRightService = false;
                try
                {
                    // Send a request to the server
                    sendMessageSync(streamObex, msgPack.GetBytes());

                    // Read response
                    BigEndianBinaryReader streamReader = null;
                    streamReader = new BigEndianBinaryReader(streamObex,Timeout);
                    StatusCode response = (StatusCode)streamReader.ReadOneByte();

                    // Take appropriate action based on server response
                    switch(response)
                    {
                        case StatusCode.OkFinal:
                            // Read response
                            UInt16 packetLength = 1;

                            // Read packet length
                            UInt16 responseLength = streamReader.readBigEndianUInt16();
                            // packetLength counts the bytes consumed so far. The header loop stops
                            // once it reaches the length the server declared.
                            packetLength += 2;

                            streamReader.ReadInt();
                            packetLength += 2;
                            // Read maximum packet length
                            MaximumBufferSize = streamReader.readBigEndianUInt16();
                            packetLength += 2;

                            // Loop until packet is completly dismantled
                            while(packetLength < responseLength)
                            {
                                // Read header
                                Header header = (Header)streamReader.ReadOneByte();
                                // Save header that will be used later on,
                                packetLength++;
                                switch(header)
                                {
                                    case Header.CONNID:
                                        // Save connection id
                                        m_byteArrayConnID = streamReader.ReadByteArray(4);
                                        packetLength += 4;
                                        break;
                                    case Header.WHO:
                                        UInt16 length = streamReader.readBigEndianUInt16();
                                        packetLength += 2;
                                        // A declared length below 3 would make the read length
                                        // negative, so it is rejected as malformed.
                                        if(length < 3)
                                            throw new ObexException(ErrorCode.UnknownObexError,"Remote Obex service sent a malformed header.");
                                        byte[] returnedTarget = streamReader.ReadByteArray(length-3);
                                        packetLength += (UInt16)(length-3);

                                        byte[] testTarget = new byte[]{0xF9, 0xEC, 0x7B, 0xC4, 
                                                                               0x95, 0x3C, 0x11, 0xD2, 0x98, 0x4E, 
                                                                               0x52, 0x54, 0x00, 0xDC, 0x9E, 0x09};
                                        if(returnedTarget == null || returnedTarget.Length < testTarget.Length)
                                        {
                                            eRightService = true;
                                        }
                                        else
                                        {
                                            for(int i = 0;i < testTarget.Length;i++)
                                            {
                                                if(returnedTarget[i] != testTarget[i])
                                                    eRightService = true;
                                            }
                                        }
                                        break;
                                    default:
                                        // Read the length and then the data with the length specified
                                        length = streamReader.readBigEndianUInt16();
                                        if(length < 3)
                                            throw new ObexException(ErrorCode.UnknownObexError,"Remote Obex service sent a malformed header.");
                                        streamReader.ReadByteArray(length-3);
                                        packetLength += (UInt16)(length+2);
                                        break;
                                } // switch
                            } // while
                            break;
                        case StatusCode.ServiceUnavailable:
                            //Get package length
                            responseLength = streamReader.readBigEndianUInt16();
                            //Parse away remaining info
                            if(responseLength > 3)
                                streamReader.ReadByteArray(responseLength-3);
                            if(synchronous)
                                throw new ObexException(ErrorCode.ServiceUnavailable,"Service was not available on remote device.");
                            m_handleAsynchronousError(ErrorCode.ServiceUnavailable,null);
                            break;
                        case StatusCode.Forbidden:
                            //Get package length
                            responseLength = streamReader.readBigEndianUInt16();
                            //Parse away remaining info
                            if(responseLength > 3)
                                streamReader.ReadByteArray(responseLength-3);
                            if(synchronous)
                                throw new ObexException(ErrorCode.Forbidden,"The Obex connection was denied by the remote Obex service.");
                            m_handleAsynchronousError(ErrorCode.Forbidden,null);
                            break;
                        default:
                            //Get package length
                            responseLength = streamReader.readBigEndianUInt16();
                            //Parse away remaining info
                            if(responseLength > 3)
                                streamReader.ReadByteArray(responseLength-3) ;
                            if (synchronous)
                                throw new ObexException(ErrorCode.UnableToConnect,"Unable to connect to remote Obex service.");
                            m_handleAsynchronousError(ErrorCode.UnableToConnect,null);
                            break;
                    } // switch
                } // try
                catch (ObexException iObexException)
                {
                    if(synchronous)
                        throw;
                    m_handleAsynchronousError(iObexException.ErrorCode,null);
                }
                catch(Exception exc)
                {
                    // Any non-Obex exception means the stream is unusable, so the connection is
                    // marked lost.
                    ConnectionError = true;
                    if (synchronous)
                        throw;
                    m_handleAsynchronousError(
                        ErrorCode.StreamError, 
                        exc
                        );
                }
                // The connected flag is set only when no error was recorded during the exchange.
                if(ErrorStatus == ErrorCode.NoError)
                {
                    lock(m_objectSynchronizeConnect)
                    {m_boolConnected = true;}

                    if (eRightService)
                    {
                        if(synchronous)
                            throw new ObexException(ErrorCode.WrongService,"Remote Obex service responded that we are connected to another service than file-browse.");
                        m_handleAsynchronousError(ErrorCode.WrongService,null);
                    }
                }
            } // if(ErrorStatus == ErrorCode.NoError)
            else
            {
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"No connection established to remote Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
            }
            OnConnectEnd();
        }
        /// <summary>
        /// Connects to a OPP service and push a file to it then disconnects.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <exception cref="ObexAlreadyConnectedException">Thrown if the 
        /// object already is connected to remote device. Disconnect first.</exception> 
        /// <exception cref="ObexForbiddenErrorException">Thrown if we do not have enough 
        /// permissions to connect to the remote Obex service.</exception>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        /// <exception cref="ObexUnableToConnectException">Thrown if we are unable to connect to the remote Obex service.</exception> 
        internal void PushToOPP(Stream streamObex, Stream input, string filename, bool synchronous)
        {
            ErrorStatus = ErrorCode.NoError;
            // We need a stream to talk over!
            if(streamObex == null)
            {
                if(!synchronous)
                {
                    ArgumentNullException exc = new ArgumentNullException();
                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                }
                else
                {
                    throw new ArgumentNullException();
                }
            }

            if(m_errorConnError== ErrorCode.NoError)            
            {
                // Prepare the Obex Connection package
                ObexMsg msgPack = new ObexMsg(StatusCode.Connect);
                // Add the connect headers
                msgPack.AddHeader(Header.OBEXVERSION,new byte[]{0x10});
                msgPack.AddHeader(Header.FLAGS,new byte[]{0x00});
                msgPack.AddHeader(Header.MAXBUF,new byte[]{0xFF,0xFF});

                try
                {
                    // Send a request to the server
                    sendMessageSync(streamObex, msgPack.GetBytes());

                    // Read response
                    BigEndianBinaryReader streamReader = null;
                    streamReader = new BigEndianBinaryReader(streamObex,Timeout);
                    StatusCode response = (StatusCode)streamReader.ReadOneByte();
                  
                    // Read response
                    UInt16 packetLength = streamReader.readBigEndianUInt16();

                    // Read flags
                    streamReader.readBigEndianUInt16();
                    
                    // Read maximum packet length
                    UInt16 maxBuf = streamReader.readBigEndianUInt16();
                    
                    // Eat up trailing headers (if any).
                    if(packetLength > 7)
                        streamReader.ReadByteArray(packetLength-7);

                    // Set read values.
                    MaximumBufferSize = maxBuf;

                    // Take proper action
                    m_handleResponse(response);

                    // Set connected flag
                    lock(m_objectSynchronizeConnect)
                    {m_boolConnected = true;}
                }
                catch(ObexTimeoutException)
                {
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(ErrorCode.Timeout, null);
                }
                catch(Exception exc)
                {
                    ConnectionError = true;
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(
                        ErrorCode.StreamError, 
                        exc
                        );
                }
            }
            else
            {
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"No connection established to a remote Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
            }
            if(ErrorStatus == ErrorCode.NoError)            
            {
                this.SendFile(input,filename,synchronous,streamObex);
            }
            // After a stream error or timeout the stream cannot be trusted, so no disconnect
            // packet is sent.
            if(ErrorStatus != ErrorCode.StreamError && ErrorStatus != ErrorCode.Timeout)
                this.DisconnectFromObexServer(synchronous,streamObex);
        }

        /// <summary>
        /// Disconnects from remote Obex service.
        /// This is the Synchronous version that block theer thread.
        /// </summary>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void DisconnectFromObexServer(bool synchronous, Stream streamObex)
		{
            m_errorConnError = ErrorCode.NoError;
            OnDisconnectBegin();
			if(Connected)
			{
                // The flag is cleared before anything is sent, so the session counts as
                // disconnected even if the exchange below fails.
                lock(m_objectSynchronizeConnect)
                {m_boolConnected = false;}

                // A blocking disconnect is refused while queued operations remain.
                if (synchronous && this.m_QueueEventQueue.Busy)
                    throw new ObexException(
                        ErrorCode.BadRequest,
                        "There are operations in queue.");
                
                // Prepare the Obex Connection package
                ObexMsg msgPack = new ObexMsg(StatusCode.Disconnect);
                try
                {
                    //Send a request to the server
                    sendMessageSync(streamObex, msgPack.GetBytes());
                    BigEndianBinaryReader streamReader = null;
                    ObexMsg responsePack = null;

                    // Read response and Create receive package to handle arriving data
                    streamReader 			= new BigEndianBinaryReader(streamObex,Timeout);
                    responsePack 			= new ObexMsg(streamObex, Timeout);
                }
                catch(ObexTimeoutException)
                {
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(ErrorCode.Timeout, null);
                }
                catch(Exception exc)
                {
                    ConnectionError = true;
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(
                        ErrorCode.StreamError, 
                        exc
                        );
                }
			}
			else
			{
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
			}
            OnDisconnectEnd();
		}

        /// <summary>
        /// Deletes specified file or empty directory on remote device.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="filename">
        /// Name of file or directory to delete.
        /// </param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void DeleteFile(string filename,bool synchronous, Stream streamObex)
        {
            ErrorStatus = ErrorCode.NoError;
            OnDeleteBegin();
            if(Connected)
			{
                // Convert the stringarray to bytearray  with 0 as terminator
                byte[] dataArray = System.Text.Encoding.BigEndianUnicode.GetBytes(filename+"\0");

                // Create a delete header pack
                ObexMsg msgPack	= new ObexMsg(StatusCode.Delete);
                if(m_byteArrayConnID != null)
                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);
                msgPack.AddHeader(Header.NAME,dataArray);

                try
                {
                    // Send a request to the server
                    sendMessageSync(streamObex, msgPack.GetBytes());

                    // We are expecting a answer from the serer
                    ObexMsg responsePack = null;

                    //Create a receive package

                    // Read response and Create receive package to handle arriving data
                    responsePack = new ObexMsg(streamObex, Timeout);

                    // Take proper action based on reply code
                    if(responsePack != null)
                        m_handleResponse(responsePack.StatusCode);
                }
                catch (ObexException iObexException)
                {
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(iObexException.ErrorCode,null);
                }
                catch(Exception exc)
                {
                    ConnectionError = true;
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(
                        ErrorCode.StreamError, 
                        exc
                        );
                }
            }
            else
			{
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
			}
            OnDeleteEnd();
        }

        /// <summary>
        /// Sets current folder on the remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="filepath">Name of new current folder. 
        /// Use .. to move up one step.</param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <param name="obexStream">An open stream connected to the remote Obex service.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void SetCurrentDirectory(string filepath, bool synchronous, Stream obexStream)
        {
            ErrorStatus = ErrorCode.NoError;
            OnSetPathBegin();
            if(Connected)
            {
                // Create a Custom header pack
                ObexMsg msgPack = new ObexMsg(StatusCode.SetPath);

                // Convert the stringarray to bytearray  with 0 as terminator
                UnicodeEncoding msgString = new UnicodeEncoding(true,false);
                // This is big-endian UTF-16 without a byte order mark, and the appended "\0" adds
                // a two-byte terminator.
                byte[] dataArray = msgString.GetBytes(filepath+"\0");	
            
                // ".." goes up one level using only FLAGS 0x03 and no NAME. Any other name is sent
                // with FLAGS 0x02.
                if(filepath.Equals(".."))
                {
                    // Create a Custom header, don't create new folder at parent location
                    msgPack.AddHeader(Header.FLAGS,new byte[]{0x03});
                }
                else
                {
                    // Create a Custom header, don't create new folder
                    msgPack.AddHeader(Header.NAME,dataArray);
                    msgPack.AddHeader(Header.FLAGS,new byte[]{0x02});
                }
                msgPack.AddHeader(Header.CONSTANTS,new byte[]{0x00});
                if(m_byteArrayConnID != null)
                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);

                try
                {
                    //Send a request to the server
                    sendMessageSync(obexStream, msgPack.GetBytes());

                    // Create receive package to handle arriving data
                    ObexMsg responsePack = new ObexMsg(obexStream, Timeout);

                    // Take proper action based on reply code
                    if(responsePack != null)
                        m_handleResponse(responsePack.StatusCode);
                }
                catch(ObexTimeoutException)
                {
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(ErrorCode.Timeout, null);
                }
                catch (ObexException iObexException)
                {
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(iObexException.ErrorCode,null);
                }
                catch(Exception exc)
                {
                    ConnectionError = true;
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(
                        ErrorCode.StreamError, 
                        exc
                        );
                }
            }
            else
            {
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
            }
            OnSetPathEnd();
        }

        /// <summary>
        /// Creates a new folder in the current directory on the remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="filepath">
        /// Name of the new to be created.
        /// </param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <param name="obexStream">An open stream connected to the remote Obex service.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void CreateSubDirectory(string filepath, bool synchronous, Stream obexStream)
        {
            ErrorStatus = ErrorCode.NoError;
            OnCreateDirectoryStart();
            if(Connected)
            {
                // Create a Custom header
                ObexMsg msgPack = new ObexMsg(StatusCode.SetPath);

                // Convert the stringarray to bytearray  with 0 as terminator
                UnicodeEncoding msgString = new UnicodeEncoding(true,false);
                byte[] dataArray = msgString.GetBytes(filepath+"\0");
                
                // Create the path in the current directory
                msgPack.AddHeader(Header.FLAGS,new byte[]{0x00});
                
                // Add the path to be created
                msgPack.AddHeader(Header.NAME,dataArray);
                msgPack.AddHeader(Header.CONSTANTS,new byte[]{0x00});
                if(m_byteArrayConnID != null)
                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);

                // Perform two times if needed. Some devices don't allow us to  create the folder
                // the first time unless we first tries to set the current folder to the root.
                for(int i = 0; i < 2; i++)
                {
                    //Make sure no error has occurred
                    if(ErrorStatus == ErrorCode.NoError)
                    {
                        try
                        {
                            //Send a request to the server
                            sendMessageSync(obexStream, msgPack.GetBytes());

                            // Create receive package to handle arriving data
                            ObexMsg responsePack = new ObexMsg(obexStream,Timeout );

                            // Take proper action based on reply code
                            if(responsePack != null)
                                m_handleResponse(responsePack.StatusCode);
                        }
                        catch(ObexException exc)
                        {
                            // Refusal codes are reported as CreateFolderDenied in asynchronous
                            // mode. In synchronous mode the rethrow passes the original exception
                            // on.
                            switch(exc.ErrorCode)
                            {
                                case ErrorCode.Forbidden:
                                case ErrorCode.NotAcceptable:
                                case ErrorCode.UnknownObexError:
                                    exc = new ObexException(ErrorCode.CreateFolderDenied,"Server denied the creation of the new folder");
                                    break;
                            }
                            if (synchronous)
                                throw ;
                            m_handleAsynchronousError(exc.ErrorCode,null);
                        }
                        catch(Exception exc)
                        {
                            ConnectionError = true;
                            if (synchronous)
                                throw ;
                            m_handleAsynchronousError(
                                ErrorCode.StreamError, 
                                exc
                                );
                        }	
                        // Reset package for another attempt
                        if(i == 0)
                        {
                            msgPack.RemoveHeader(Header.FLAGS);
                            msgPack.RemoveHeader(Header.NAME);
                            msgPack.AddHeader(Header.FLAGS,new byte[]{0x03});
                        } // If
                    } // If
                } // For
            }
            else
            {
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
            }
            OnCreateDirectoryEnd();
        }

        /// <summary>
        /// Gets a list of files and folders in the current directory on the remote Obex service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void GetCurrentDirectory(bool synchronous, Stream streamObex)
        {
            ErrorStatus = ErrorCode.NoError;
            OnGetPathBegin();
            if (Connected)
            {
			    
                // Create a Obex FileFolderBrowserHeader Pack
                ObexMsg	msgPack 				= new ObexMsg(StatusCode.GetPath);

                // Add the connection id header
                if(m_byteArrayConnID != null)
                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);

                // Add the target are: "x-obex/folder-listing"
                msgPack.AddHeader(Header.TYPE,new byte[]{0x00,0x19,					// Lenght of the following
                                                         0x78,0x2D,0x6F,0x62,0x65,0x78,0x2F,0x66,0x6F,0x6C,0x64,0x65,0x72,0x2D,
                                                         0x6C,0x69,0x73,0x74,0x69,0x6E,0x67,0x00});
                String strFolderFiles              = "";
                try
                {
                    // Send a request to the server
                    sendMessageSync(streamObex, msgPack.GetBytes());
                    ObexMsg responsePack 				=  new ObexMsg(streamObex, Timeout);
                    if(responsePack != null)
                        m_handleResponse(responsePack.StatusCode);

                    UTF8Encoding utf8Encoding    = new UTF8Encoding();

                    // A reply may carry no BODY, in which case the listing starts empty.
                    if(responsePack.HeaderExists(Header.BODY))
                    {
                        byte[] dataArray = responsePack.GetHeader(Header.BODY);
                        strFolderFiles = utf8Encoding.GetString(dataArray, 0, dataArray.Length);
                    }

                    // Read data in a loop while there are data left on the remote device.
                    while(responsePack.StatusCode == StatusCode.ContinueFinal)
                    {
                        ObexMsg partialMsgPack = new ObexMsg(StatusCode.GetPath);
                        sendMessageSync(streamObex, partialMsgPack.GetBytes());
                        responsePack = new ObexMsg(streamObex, Timeout);

                        if(responsePack != null)
                        {
                            byte[] dataArray = responsePack.GetHeader(Header.BODY);
                            strFolderFiles += utf8Encoding.GetString(dataArray, 0, dataArray.Length);                            
                        }  // If
                    }  // while
                }
                catch(ObexTimeoutException)
                {
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(ErrorCode.Timeout, null);
                }
                catch(Exception exc)
                {
                    ConnectionError = true;
                    if (synchronous)
                        throw ;
                    m_handleAsynchronousError(
                        ErrorCode.StreamError, 
                        exc
                        );
                }

                // Parsing runs even after a transfer error. An empty string leaves the current
                // Items list untouched.
                try
                {
                    // Only remove the white-spaces at each end of the list
                    m_extractFileFolder(strFolderFiles.Trim());
                }
                catch(XmlException exc)
                {
                    if (synchronous)
                        throw ;
                    // In asynchronous mode invalid XML is reported through the Error event and
                    // GetPathEnd is still raised.
                    OnError(ErrorCode.SystemError, "Xml data is not valid.", exc);
                }
			}
            else
			{
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                OnError(ErrorCode.NoConnection, "Not connected to Obex service.", null);
			}
            OnGetPathEnd();
        }

        /// <summary>
        /// Sends file to remote Obex Service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="input">
        /// Open Stream to send.
        /// </param>
        /// <param name="remoteName">
        /// The name that the file will have on the remote device.
        /// </param>
        /// <param name="synchronous">
        /// <example>
        /// True if this is a synchronous call, which means that exceptions will be thrown instead of passed by events.
        /// </example>
        /// </param>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void SendFile(Stream input,string remoteName, bool synchronous, Stream streamObex)
        {
            //Make sure error is cleared
            ErrorStatus = ErrorCode.NoError;
            // Clearing the abort flag here means an Abort call made before the transfer starts has
            // no effect.
            Aborted = false;

            // Verify arguments.
            if(input == null)
            {
                if(!synchronous)
                {
                    ArgumentNullException exc = new ArgumentNullException();
                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                }
                else
                {
                    throw new ArgumentNullException();
                }
            }
            
            long sourceLength = -1;
            long sourcePosition = 0;

            if(ErrorStatus == ErrorCode.NoError)            
            {
                //Try to get position and length of the stream.
                //Some streams does not support that so we suppress the
                //exceptions and instead use to end of stream as length indicator, sadly.
                try
                {
                    sourceLength = input.Length;
                    sourcePosition = input.Position;
                }
                catch(ObjectDisposedException exc)
                {
                    // A disposed source is recorded as SourceLost, so the Connected branch below
                    // skips sending.
                    ErrorStatus = ErrorCode.SourceLost;
                    sourcePosition = 0;
                    sourceLength = -1;
                    if (synchronous)
                        throw;
                    m_handleAsynchronousError(ErrorCode.SourceLost, exc);
                }
                catch(NotSupportedException)
                {
                    sourcePosition = 0;
                    sourceLength = -1;
                }
                catch(Exception exc)
                {
                    sourcePosition = 0;
                    sourceLength = -1;
                    if (synchronous)
                        throw;
                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                }
            }

            if(Connected)
            {
                
                // The reported length is the bytes remaining from the current position. It is -1 -
                // 0 = -1 when the stream cannot report a length.
                OnPutFileBegin(0, sourceLength - sourcePosition, input);

                // Just make sure no error has occurred since the begin event.
                if(ErrorStatus == ErrorCode.NoError)
                {
                    int iLoopCounter = 0; 
                    byte[] dataArray = System.Text.Encoding.BigEndianUnicode.GetBytes(remoteName+"\0");

                    ObexMsg msgPack 				= null;

                    ObexMsg responsePack 			= null;
                              
                    //Send the connect package
                    msgPack = new ObexMsg(StatusCode.Put);
                    if(m_byteArrayConnID != null)
                        msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);

                    msgPack.AddHeader(Header.NAME,dataArray);
                    // The LENGTH header is added only when the size is known and fits in 32 bits.
                    // Otherwise the receiver gets no size hint.
                    if(sourceLength != -1 && sourceLength < UInt32.MaxValue)
                    {
                        // This file transfer has a finite length. 
                        // Specify that in the Obex header.
                        // Only the lower 32 bits of the long is set. OBEX sucks.
                        MemoryStream sourceLengthMemoryStream = new MemoryStream();
                        BigEndianBinaryWriter sourceLengthWriter = new BigEndianBinaryWriter(sourceLengthMemoryStream);
                        sourceLengthWriter.writeBigEndianInt32(Convert.ToUInt32(sourceLength));
                        msgPack.AddHeader(Header.LENGTH, sourceLengthMemoryStream.ToArray());
                    }

                    msgPack.AddHeader(Header.BODY,new byte[0]);
                    
                    // Only send if we still have a valid connection and post an errorevent if we don't.
                    try
                    {
                        //Send the body pack

                        sendMessageSync(streamObex, msgPack.GetBytes());
                        //Get the response
                        responsePack = new ObexMsg(streamObex, Timeout);
                    }
                    catch(ObexException exc)
                    {
                        if (synchronous)
                            throw;
                        m_handleAsynchronousError(exc.ErrorCode,null);
                    }
                    catch(Exception exc)
                    {
                        ConnectionError = true;
                        if (synchronous)
                            throw;
                        m_handleAsynchronousError(ErrorCode.StreamError, exc);
                    }

                    if(ErrorStatus == ErrorCode.NoError)
                    {
                        try
                        {
                            // See if remote side responded to operation.
                        
                            if(responsePack != null)
                                m_handleTransferResponse(responsePack.StatusCode, streamObex, synchronous);
                        }
                        catch
                        {
                            throw;
                        }
                    } // If

                    // Prepare to send body contents from the source stream.
                    bool bSendComplete = false;
                    byte[] bodyArray = null;

                    while(bSendComplete == false && ErrorStatus == ErrorCode.NoError)
                    {
                        int byteCount = 0;
                        // This is the space reserved for packet overhead: the UTF-16 name bytes
                        // plus fixed header sizes of 19 bytes. For example, "a.txt" plus its
                        // terminator is 12 bytes, so 31 bytes are reserved, and with a 255-byte
                        // maximum each packet carries at most 224 body bytes.
                        long obexHeaderLength = dataArray.Length+5+5+3+3+3;

                        try
                        {
                            if(sourceLength != -1)
                            {
                                // This stream supports length and position property, read exactly that amount.
                                int bytesLeft = Convert.ToInt32(sourceLength - sourcePosition);
                                // The last chunk is reached when the remaining bytes fit in one
                                // packet. With 224 bytes of room and 100 left, this sends 100
                                // bytes and ends the loop.
                                if(bytesLeft < this.MaximumBufferSize - obexHeaderLength)
                                {
                                    byteCount = bytesLeft;
                                    bSendComplete = true;
                                }
                                else
                                    byteCount = Convert.ToInt32(this.MaximumBufferSize -obexHeaderLength);

                                bodyArray = new byte[byteCount];
                                int bytesRead = 0;
                                while(bytesRead < byteCount)
                                {
                                    int readCount = input.Read(bodyArray, bytesRead, byteCount - bytesRead);
                                    if(readCount == 0)
                                        break;
                                    bytesRead += readCount;
                                }
                                sourcePosition += byteCount;
                            }
                            else
                            {
                                // This stream does not support length and position, read up to the maximum buffer size at a time until end of stream.
                                bodyArray = new byte[(int)this.MaximumBufferSize];
                                // When the length is unknown, bytes are read one at a time and
                                // stored from offset obexHeaderLength onward. A read of zero bytes
                                // marks the end of the stream and ends the transfer.
                                for(int i = (int)obexHeaderLength; i < this.MaximumBufferSize; i++)
                                {
                                    if(input.Read(bodyArray, i, 1) == 0 || sourcePosition == sourceLength)
                                    {
                                        bSendComplete = true;
                                        break;
                                    }
                                    else
                                    {
                                        sourcePosition++;
                                        byteCount++;
                                    }
                                }
                            }
                        }
                        catch(ObjectDisposedException)
                        {
                            if (synchronous)
                                throw;
                            m_handleAsynchronousError(ErrorCode.SourceLost, null);
                        }
                        catch(Exception exc)
                        {
                            if (synchronous)
                                throw;
                            m_handleAsynchronousError(ErrorCode.SystemError, exc);
                        }

                        if(ErrorStatus == ErrorCode.NoError)
                        {
                            // Only the unknown-length path leaves a buffer longer than byteCount.
                            // Its data starts at obexHeaderLength, so that is the offset copied
                            // from. In the known-length path byteCount equals the array length and
                            // no copy happens.
                            if(byteCount != bodyArray.Length)
                            {
                                byte[] tempArray = new byte[byteCount];
                                Array.Copy(bodyArray, (int)obexHeaderLength, tempArray, 0, byteCount);
                                bodyArray = tempArray;
                            }

                            //Send the request to the server
                            if(bSendComplete == true)
                            {
                                msgPack = new ObexMsg(StatusCode.Delete);
                                msgPack.AddHeader(Header.EOBODY,bodyArray);
                                if(m_byteArrayConnID != null)
                                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);
                            }
                            else
                            {
                                msgPack = new ObexMsg(StatusCode.Put);
                                if(m_byteArrayConnID != null)
                                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);
                                msgPack.AddHeader(Header.BODY,bodyArray);
                            }
                            //Create a receive package
                            try
                            {
                                // Abort is checked once per packet. Setting ErrorStatus to Aborted
                                // stops the send loop after this exchange.
                                if(!Aborted)
                                    sendMessageSync(streamObex, msgPack.GetBytes());
                                else
                                {
                                    ErrorStatus = ErrorCode.Aborted;
                                    sendMessageSync(streamObex,new byte[] {0xFF, 0x00, 0x03});
                                }
                                
                                iLoopCounter++;

                                //Read response and Create receive package to handle arriving data
                                responsePack  				 = new ObexMsg(streamObex, Timeout);

                            }
                            catch(ObexException exc)
                            {
                                if (synchronous)
                                    throw;
                                m_handleAsynchronousError(exc.ErrorCode,null);
                            }
                            catch(Exception exc)
                            {
                                ConnectionError = true;
                                if (synchronous)
                                    throw;
                                m_handleAsynchronousError(
                                    ErrorCode.StreamError, 
                                    exc
                                    );
                            }
                        } // If
                        if(ErrorStatus == ErrorCode.NoError)
                        {
                            try
                            {
                                if(responsePack != null)
                                    m_handleTransferResponse(responsePack.StatusCode, streamObex, synchronous);
                            }
                            catch
                            {
                                throw;
                            }
                        } // If                        
                        // When the length is unknown (-1), position stands in as the total so
                        // progress never reports a length smaller than what has been sent.
                        OnPutFileProgress(sourcePosition, (sourceLength < sourcePosition ? sourcePosition : sourceLength), input);
                    }
                }
            } // If
            else
            {
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
            }
            if(ErrorStatus == ErrorCode.Aborted)
            {
                if (synchronous)
                    throw new ObexException(ErrorCode.Aborted,"Sending was aborted.");
                m_handleAsynchronousError(ErrorStatus,null);
            }
            OnPutFileEnd(sourcePosition, (sourceLength < sourcePosition ? sourcePosition : sourceLength), input);
        }

        /// <summary>
        /// Gets file from remote Obex Service.
        /// This is the Synchronous version that block the thread.
        /// </summary>
        /// <param name="output">
        /// An open stream to write the received file to.
        /// </param>
        /// <param name="remotename">
        /// The name of the file to retrieve from the remote device.
        /// </param>
        /// <param name="synchronous">
        /// Determines if the call is synchronous or asynchronous. If this parameter is true, it will thrown an exception instead of 
        /// sending events.
        /// </param>
        /// <param name="streamObex">An open stream connected to the remote Obex service.</param>
        /// <exception cref="ObexTimeoutException">Thrown if the operation times out.</exception> 
        /// <exception cref="ObexTransportException">Thrown if there is a
        /// problem with the stream is thrown in the session.
        /// </exception>
        internal void ReceiveFile(Stream output, string remotename, bool synchronous, Stream streamObex)
        {
            //Make sure error is cleared
            ErrorStatus = ErrorCode.NoError;
            Aborted = false;

            // Verify arguments.
            if(output == null)
            {
                if(!synchronous)
                {
                    ArgumentNullException exc = new ArgumentNullException();
                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                }
                else
                {
                    throw new ArgumentNullException();
                }
            }

            long position = 0;
            // The length is not known until the first reply, so -1 is reported here.
            OnGetFileBegin(position, -1, output);

            long length = -1;

            if(Connected)
            {
                if(ErrorStatus == ErrorCode.NoError)
                {

                    // Convert the stringarray to bytearray  with 0 as terminator
                    byte[] dataArray = System.Text.Encoding.BigEndianUnicode.GetBytes(remotename+"\0");

                    // Create the packet
                    ObexMsg msgPack = new ObexMsg(StatusCode.GetPath);
                    msgPack.AddHeader(Header.CONNID,m_byteArrayConnID);

                    ObexMsg responsePack = null;

                    msgPack.AddHeader(Header.NAME,dataArray);

                    // Only send if we still have a valid connection and post an errorevent if we don't.
                    try
                    {
                        sendMessageSync(streamObex, msgPack.GetBytes());
                        responsePack = new ObexMsg(streamObex, Timeout);
                        byte[] lengthField = responsePack.GetHeader(Header.LENGTH);
                        if(lengthField != null && lengthField.Length >= 4)
                        {
                            // The first four bytes of the LENGTH header are combined big-endian.
                            // For example, 00 00 01 00 gives 256.
                            length = Convert.ToInt64((lengthField[0] << 24
                                | lengthField[1] << 16
                                | lengthField[2] << 8
                                | lengthField[3]));
                        }


                        // The server answers with Continue while more data follows. Each round
                        // writes the BODY, reports progress and asks for the next part.
                        while(responsePack != null
                            &&  responsePack.StatusCode == StatusCode.ContinueFinal
                            && ErrorStatus == ErrorCode.NoError )
                        {
                            dataArray = responsePack.GetHeader(Header.BODY);
                            // If the package just contains headers and no body/data arraym there is nothing to write to the file then
                            if(dataArray !=null)
                            {
                                // Store the data to the file
                                try
                                {
                                    output.Write(dataArray,0,dataArray.Length);
                                    position = output.Position;
                                }
                                catch(Exception exc)
                                {
                                    if (synchronous)
                                        throw;
                                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                                }
                            }
                            OnGetFileProgress(position, length, output);

                            // Send the next msg
                            // Create a receive package
                            if(ErrorStatus == ErrorCode.NoError)
                            {
                                msgPack = new ObexMsg(StatusCode.GetPath);
                                // On abort, the abort bytes are sent instead of the next request,
                                // and the reply is still read so the stream stays aligned.
                                if(!Aborted)
                                    sendMessageSync(streamObex, msgPack.GetBytes());
                                else
                                {
                                    sendMessageSync(streamObex, new byte[] {0xFF, 0x00, 0x03});
                                }
                                // Read response and Create receive package to handle arriving data
                                responsePack = new ObexMsg(streamObex, Timeout);
                            } // If
                        } // While
                    }
                    catch(ObexTimeoutException)
                    {
                        if (synchronous)
                            throw;
                        m_handleAsynchronousError(ErrorCode.Timeout, null);
                    }
                    catch(Exception exc)
                    {
                        if (synchronous)
                            throw;
                        m_handleAsynchronousError(ErrorCode.StreamError, exc);
                    }

                    // The final reply decides the outcome: OkFinal carries the last data in
                    // EOBODY, while other codes become errors.
                    if(responsePack != null)
                    {
                        switch(responsePack.StatusCode)
                        {
                            // Finished just store all the received data and proceed as normal
                            case StatusCode.OkFinal:
                                dataArray = responsePack.GetHeader(Header.EOBODY);
                                // If the package just contains headers and no body/data arraym there is nothing to write to the file then
                                if(dataArray !=null)
                                {
                                    // Store the data to the file
                                    try
                                    {
                                        output.Write(dataArray,0,dataArray.Length);
                                        position = output.Position;
                                    }
                                    catch(Exception exc)
                                    {
                                        if (synchronous)
                                            throw;
                                        m_handleAsynchronousError(ErrorCode.SystemError, exc);
                                    }
                                } // If
                                break;
                            // We received an abort message, notify remote device and notify api user.
                            case StatusCode.Abort:
                                // respond with three bytes: 0xA0, 0x00, 0x03
                                sendMessageSync(streamObex,new byte[] {0xA0, 0x00, 0x03});
                                if (synchronous)
                                    throw new ObexException(ErrorCode.Aborted,"Transfer was aborted.");
                                m_handleAsynchronousError(ErrorCode.Aborted,null);
                                break;
                            // Transfer was aborted for security reasons, notify api user.
                            case StatusCode.Forbidden:
                                if (synchronous)
                                    throw new ObexException(ErrorCode.SecurityAbort,"Transfer was aborted for security reasons.");
                                m_handleAsynchronousError(ErrorCode.SecurityAbort,null);
                                break;
                            // Local error handling (no response to remote device)
                            default:
                                // This is a error response from remote device, handle it locally so that proper events are raised if needed.
                                if(responsePack != null)
                                {
                                    // Take proper action based on reply code
                                    try
                                    {
                                        m_handleResponse(responsePack.StatusCode);
                                    }
                                    catch(ObexException exc)
                                    {
                                        if (synchronous)
                                            throw;
                                        m_handleAsynchronousError(exc.ErrorCode,null);
                                    }
                                }
                                break;
                        } // Switch
                    } // If
                } // If
            } // If
            else
            {
                if(synchronous)
                    throw new ObexException(ErrorCode.NoConnection,"Not connected to Obex service.");
                m_handleAsynchronousError(ErrorCode.NoConnection,null);
            }
            if(ErrorStatus == ErrorCode.NoError)
            {
                try
                {
                    // The final position reported to GetFileEnd comes from the output stream
                    // itself, not from the bytes counted.
                    position = output.Position;
                }
                catch(ObjectDisposedException exc)
                {
                    position = 0;
                    if (synchronous)
                        throw;
                    m_handleAsynchronousError(ErrorCode.SystemError, exc);
                }
            }

            // The abort flag is checked again after the exchange, so an abort requested during the
            // transfer is always reported before the end event.
            if(Aborted)
            {
                if (synchronous)
                    throw new ObexException(ErrorCode.Aborted,"Transfer was aborted.");
                m_handleAsynchronousError(ErrorCode.Aborted,null);
            }
            OnGetFileEnd(position, length, output);
        }
        #endregion

        #region Helper methods called from message thread
        /// <summary>
        /// Handles asynchronous error situations.
        /// </summary>
        /// <param name="error">Error code to pass.</param>
        /// <param name="excDetail"> Exception that caused of this error.</param>
        private void m_handleAsynchronousError(
            ErrorCode error, 
            Exception  excDetail)
        {
            // Recording the error here is what makes the caller's later ErrorStatus checks skip
            // the remaining steps.
            ErrorStatus = error;
            switch(error)
            {	
                case ErrorCode.Aborted:
                    OnError(ErrorCode.Aborted, "Operation was aborted.", excDetail);
                    break;
                case ErrorCode.AlreadyConnected:
                    OnError(ErrorCode.AlreadyConnected, "A connection is already established.", excDetail);
                    break;
                case ErrorCode.AlreadyCopying:
                    OnError(ErrorCode.AlreadyConnected, "A copy operation is already running.", excDetail);
                    break;
                case ErrorCode.BadRequest:
                    OnError(ErrorCode.BadRequest, "Remote Obex service did not understand request", excDetail);
                    break;
                case ErrorCode.SecurityAbort:
                    OnError(ErrorCode.SecurityAbort, "File transfer was aborted for security reasons.", excDetail);
                    break;
                case ErrorCode.DeleteDirectoryFailed:
                    OnError(ErrorCode.DeleteDirectoryFailed, "The remote Obex server only support deletion of empty folders. Delete the files inside before deleting the folder itself.", null);
                    break;
                case ErrorCode.DisconnectFailed:
                    OnError(ErrorCode.DisconnectFailed, "Failed to disconnect from the remote Obex service.", excDetail);
                    break;
                case ErrorCode.Forbidden:
                    OnError(ErrorCode.Forbidden, "The request was aborted for security reasons.", excDetail);
                    break;
                case ErrorCode.InternalServerError:
                    OnError(ErrorCode.InternalServerError, "Request caused an internal server error on the remote Obex service."
                        + "This is likely because the remote device do not allow the requested operation.", excDetail);
                    break;
                case ErrorCode.CreateFolderDenied:
                    OnError(ErrorCode.CreateFolderDenied, "Server denied the creation of the new folder",null);
                    break;
                case ErrorCode.SendDenied:
                    OnError(ErrorCode.SendDenied, "The file transfer was denied by the device.",null);
                    break;
                case ErrorCode.NoConnection:
                    OnError(ErrorCode.NoConnection, "No connection established to a remote Obex service.", excDetail);
                    break;
                case ErrorCode.NoError:
                    break;
                case ErrorCode.SourceLost:
                    OnError(ErrorCode.SourceLost, "The Stream that provides the data to send was lost.", excDetail);
                    break;
                case ErrorCode.NotFound:
                    OnError(ErrorCode.NotFound, "File or folder not found on device.", excDetail);
                    break;
                case ErrorCode.NotImplemented:
                    OnError(ErrorCode.NotImplemented, "Requested feature is not implemented on the Obex server running on the remote device.", excDetail);
                    break;
                case ErrorCode.ServiceUnavailable:
                    OnError(ErrorCode.ServiceUnavailable, "Service was unavailable from remote device.", excDetail);
                    break;
                case ErrorCode.StreamError:
                    // A stream error also marks the connection lost, so later calls fail with
                    // NoConnection.
                    ConnectionError = true;
                    OnError(ErrorCode.StreamError, "The communication with the device was lost. Either the transport layer (e.g. a Stream) was closed or disposed.\n"
                        + "It could also be that the receiving end crashed or ended the connection abruptly.", excDetail);
                    break;
                case ErrorCode.SystemError:
                    OnError(ErrorCode.SystemError, "There was an unknown general error. Check the SystemException property to determine the cause of it.", excDetail);
                    break;
                case ErrorCode.Timeout:
                    OnError(ErrorCode.Timeout, "Reading from remote Obex service timed out.", excDetail);
                    break;
                case ErrorCode.DatabaseFull:
                    OnError(ErrorCode.DatabaseFull, "Device reported it could not handle more data.", excDetail);
                    break;
                case ErrorCode.UnableToConnect:
                    OnError(ErrorCode.UnableToConnect, "Unable to connect to remote Obex service.", excDetail);
                    break;
                case ErrorCode.UnknownObexError:
                    OnError(ErrorCode.UnknownObexError, "The Obex service answered something this client does not understand.", excDetail);
                    break;
                case ErrorCode.WrongService:
                    OnError(ErrorCode.WrongService, "Remote Obex service responded that we are connected to another service than the file-browser.", excDetail);
                    break;
            }
        }

        /// <summary>
        /// Analyses the results of the requested service.
        /// </summary>
        /// <param name="response">The response from the remote Obex device.</param>
        /// <param name="streamObex">A open stream that is connected to a remote Obex service.</param>
        /// <param name="synchronous"></param>
        private void m_handleTransferResponse(StatusCode response, Stream streamObex, bool synchronous)
        {
            switch(response)
            {
                // We received an abort message, acknowledge that.
                case StatusCode.Abort:
                    // respond with three bytes: 0xA0, 0x00, 0x03
                    sendMessageSync(streamObex, new byte[] {0xA0, 0x00, 0x03});
                    break;
                case StatusCode.Forbidden:
                    if (synchronous)
                        throw new ObexException(ErrorCode.SecurityAbort,"Transfer was aborted for security reasons.");
                    m_handleAsynchronousError(ErrorCode.SecurityAbort,null);
                    break;
                default:
                    try
                    {
                        m_handleResponse(response);
                    }
                    catch(ObexException)
                    {
                        if (synchronous)
                            throw;
                        // In asynchronous mode every refused response is reported as SendDenied,
                        // whatever the original code was.
                        m_handleAsynchronousError(ErrorCode.SendDenied,null);
                    }
                    break;
            }
        }

        /// <summary>
        /// Decodes the response status code from the remote Obex service,
        /// and responds accordingly.
        /// </summary>
        /// <param name="response"> Response code (se OBEX spec).</param>
        private void m_handleResponse(StatusCode response)
        {
            // Every code except OkFinal and ContinueFinal throws. Abort and Conflict also set
            // ErrorStatus directly.
            switch(response)
            {
                case StatusCode.BadRequest:
                    throw new ObexException(ErrorCode.BadRequest,"Server did not understand request.");
                case StatusCode.Forbidden:
                    throw new ObexException(ErrorCode.Forbidden,"Server understood request but refuses to execute.");
                case StatusCode.InternalServerError:
                    throw new ObexException(ErrorCode.InternalServerError,"Request caused an internal server error.");
                case StatusCode.Notfound:
                    throw new ObexException(ErrorCode.NotFound,"File or folder not found on remote device.");
                case StatusCode.PreconditionFailed:
                    throw new ObexException(ErrorCode.DeleteDirectoryFailed,
                        "The remote Obex server only support deletion of empty folders. " +
                        "Delete the files inside before deleting the folder itself." );
                case StatusCode.NotImplemented:
                    throw new ObexException(ErrorCode.NotImplemented,"Server have not implemented that operation.");
                case StatusCode.Timeout:
                    throw new ObexException(ErrorCode.Timeout,"Server did not understand request.");
                case StatusCode.DatabaseFull:
                    throw new ObexException(ErrorCode.DatabaseFull,"Server could not handle more data.");
                case StatusCode.Unauthorized:
                    throw new ObexException(ErrorCode.Forbidden,"Server did not understand request.");
                case StatusCode.NotAcceptable:
                    throw new ObexException(ErrorCode.NotAcceptable,"Server did not accept the transfer request.");
                case StatusCode.UnsupportedMediaType:
                    throw new ObexException(ErrorCode.UnsupportedMediaType,"Server did not allow this type of media to be stored. " +
                                                                           "This is often due to the device being unable to properly display or " +
                                                                           "output this type of media.");
                case StatusCode.OkFinal:
                    // This is not an error, so just do nothing about it.
                    break;
                case StatusCode.ContinueFinal:
                    // This is not an error, so just do nothing about it.
                    break;
                case StatusCode.Abort:
                    ErrorStatus = ErrorCode.Aborted;
                    throw new ObexException(ErrorCode.Aborted,"Server aborted the operation.");
                case StatusCode.Conflict:
                    ErrorStatus = ErrorCode.Conflict;
                    throw new ObexException(ErrorCode.Conflict,"Operation caused a conflict in server. This can either be due " +
                                                               "to server being busy or a sharing violation.");
                default:
                    throw new ObexException(ErrorCode.BadRequest,"Remote Obex service answered something we did not understand. " + 
                                                                 "(" + 
                                                                 String.Format("{0:x2}", (int)response) + 
                                                                 ")" );
            }
        }

        /// <summary>		
        /// This method excract Files/Folders names and its attributes from the xml file
        /// Declaration of the private method "extractFileFolder".
        /// </summary>
        /// <param name="xmlData">This string contains the xml files received from the remote device</param>
        /// <exception cref="System.Xml.XmlException">Thrown if the XML parser encounters invalid xml data.</exception>
		private void m_extractFileFolder(string xmlData)
		{
			try
			{
				
				// An empty listing returns without clearing the list, so Items keeps the previous
				// contents.
				if (xmlData.Length > 0)
				{
					XmlDocument xmldoc 		= new XmlDocument();

					// Stop the document from linkning to the internet
					xmldoc.XmlResolver   	= null;

					/* WORKAROUND FOR NOKIA:es INCOMPABILITIES */
					// Remove anything before the <xml> field
					int iLocationXmlField	= xmlData.IndexOf(">");
					// Any text between the first '>' and the folder-listing start tag is removed
					// before parsing.
					int iLocationXmlVersionOtherDevice	= xmlData.IndexOf("<folder-listing version=\"1.0\">");
					if(iLocationXmlField != -1 && iLocationXmlVersionOtherDevice != -1)
					{
						xmlData = xmlData.Remove(iLocationXmlField+1,(iLocationXmlVersionOtherDevice-(iLocationXmlField+1)));
					}

					// Remove trailing garbage
					int iTrailingGarbageIndex = xmlData.IndexOf("</folder-listing>");
					if(iTrailingGarbageIndex != -1)
					{
						iTrailingGarbageIndex += "</folder-listing>".Length;
						xmlData = xmlData.Remove(iTrailingGarbageIndex, xmlData.Length-iTrailingGarbageIndex);
					}
					/* WORKAROUND END */

					xmldoc.LoadXml(xmlData);

					// Get all folder nodes
					XmlNodeList xmlFolderNodeList = xmldoc.GetElementsByTagName("folder");
					XmlNodeList xmlFileNodeList = xmldoc.GetElementsByTagName("file");


					//Open the threadsafety block
					lock(m_objectSynchronizeFileFolder)	
					{
						// The list is cleared and refilled under the lock, folders first and then
						// files.
						m_ArrayFileFolderList.Clear();

						
						// Add all folder objects
						for (int iCurrentNode=0;iCurrentNode < xmlFolderNodeList.Count;iCurrentNode++)
						{						
							if (xmlFolderNodeList.Count>0) // We do have a file on the xml list
							{
								XmlNode xmlFolderNode 		= xmlFolderNodeList.Item(iCurrentNode);
								FileFolder fileObject 		    = new FileFolder(xmlFolderNode);

								// Second addition of the object itself to the arraylist
								m_ArrayFileFolderList.Add(fileObject);
							}
						}

						// Add all file objects
						for (int iCurrentNode=0;iCurrentNode < xmlFileNodeList.Count;iCurrentNode++)
						{						
							if (xmlFileNodeList.Count>0) // We do have a file on the xml list
							{
								XmlNode xmlFileNode 		= xmlFileNodeList.Item(iCurrentNode);
								FileFolder fileObject 		    = new FileFolder(xmlFileNode);
		
								// Second addition of the object itself to the arraylist
								m_ArrayFileFolderList.Add(fileObject);
							}
						}
					}
				}
			}
			catch(XmlException)
			{
				throw;
			}
		}
        #endregion
        #region Methods running on all threads
        internal void sendMessageSync(Stream streamObex, byte[] msg)
        {
            try
            {
                // The message is flushed after writing so the whole packet leaves before the reply
                // is read.
                streamObex.Write(msg, 0, msg.Length);
                streamObex.Flush();
            }
            catch(ObjectDisposedException)
            {
                throw;
            }
            catch(IOException)
            {
                throw;
            }
        }
        #endregion
    }
}
