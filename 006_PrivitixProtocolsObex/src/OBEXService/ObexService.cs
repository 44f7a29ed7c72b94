using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using Privitix.BlueTools;
using Privitix.Protocols.Obex;
using Privitix.Protocols.Obex.OBEXService;
namespace Privitix.Protocols.Obex.OBEXService
{
	/// <summary>
	/// ObexService class
	/// </summary>
	public class ObexService
	{
		/// <summary>
		/// Max buffer size
		/// </summary>
		private static ushort m_maxBufferSize = 0x1000;

		/// <summary>
		/// Static, so the last instance constructed sets the root returned by RootFolder.
		/// </summary>
		private  static ObexFolder m_rootFolder;

		/// <summary>
		/// The root folder of this service instance
		/// </summary>
		private ObexFolder m_serviceRootFolder;

		/// <summary>
		/// SDP attribute id of the Bluetooth profile descriptor list
		/// </summary>
		private const int ProfileDescriptorListAttribute = 0x0009;

		/// <summary>
		/// SDP attribute id of the supported formats list
		/// </summary>
		private const int SupportedFormatsListAttribute = 0x0303;

		#region private variables

		/// <summary>
		/// m_manager to control the manager
		/// </summary>
		private Manager m_manager = null;

		/// <summary>
		/// The prefferd network
		/// </summary>
		private Network m_network = null;

		/// <summary>
		/// The local service
		/// </summary>
		private LocalService m_service = null;

		/// <summary>
		/// List of all the ObexSessions
		/// </summary>
		private Hashtable m_obexSessions = null;
			
		/// <summary>
		/// A hashtable list containing the streams for transfering files.
		/// Using the session's connection id as key.
		/// This is done to manage the situation where we only have files willing to be pushed or retrieved
		/// without doing connect, getPath or push (in case of push)
		/// </summary>
		private Hashtable m_FileStreams = null;

		/// <summary>
		///  The name of the service advertized
		/// </summary>
		private string m_name = String.Empty;

		private string m_description = String.Empty;

		/// <summary>
		///  The type of the OBEXService
		/// </summary>
		private ObexServiceType m_obexServiceType = ObexServiceType.ObexFTP;

		private object m_oLockObject = new object();
		#endregion // private variables

		#region constructors
		/// <summary>
		/// Initializes a new instance of the <see cref="ObexService"/> class.
		/// </summary>
		/// <param name="obexServiceType">Type of the obex service.</param>
		/// <param name="name">The name.</param>
		/// <param name="description">The description.</param>
		/// <param name="rootFolder">The root folder.</param>
		public ObexService(ObexServiceType obexServiceType, string name, string description, ObexFolder rootFolder)
		{
			try
			{
				// The root folder must already exist; the service never creates it, and a missing
				// folder makes the constructor throw before any Bluetooth setup runs.
				DirectoryInfo dirInfo = new DirectoryInfo(rootFolder.Path);
        
				if (dirInfo.Exists)
				{		
					m_name = name;
					m_description = description;
					m_manager = Manager.GetManager();
					// The first network reported by the manager is always the one used.
					m_network = m_manager.Networks[0];
					m_service = new LocalService(obexServiceType == ObexServiceType.ObexFTP ? ServiceType.OBEXFileTransfer : ServiceType.OBEXObjectPush, name, description);
			
					//	Service sessions
					m_obexSessions = new Hashtable();
			
					//	Root
					m_rootFolder = rootFolder;
					m_serviceRootFolder = rootFolder;
			
					//	OBEX Service Type
					m_obexServiceType = obexServiceType;
			
					//	Instanciate Hashtable
					m_FileStreams = new Hashtable();

					// Profile descriptor: service class and version 1.0
					m_service.ServiceRecord.Attributes[ProfileDescriptorListAttribute] = new object[] { new object[] { m_service.ServiceType.GUID, (ushort)0x0100 } };

					// Only the object push service advertises a supported formats list; the file
					// transfer record carries just the profile descriptor.
					if (obexServiceType == ObexServiceType.ObexObjectPush) {
						// vCard 2.1, vCard 3.0, vCal 1.0, iCal 2.0, vNote, vMessage, any type
						m_service.ServiceRecord.Attributes[SupportedFormatsListAttribute] 
							= new object[] { (byte)0x01, (byte)0x02,
											   (byte)0x03, (byte)0x04, 
											   (byte)0x05, (byte)0x06, (byte)0xFF };
					}
				}
				else
				{	
					throw new Exception("" + rootFolder.Path + " do not exists");
				}
			}
			catch (Exception exception)
			{
				throw exception;
			}
		}
        
		/// <summary>
		/// Initializes a new instance of the <see cref="ObexService"/> class.
		/// </summary>
		/// <param name="bufferSize">The service MaxBufferSize.</param>
		/// <param name="obexServiceType">Type of the obex service.</param>
		/// <param name="name">The name.</param>
		/// <param name="description">The description.</param>
		/// <param name="rootFolder">The root folder.</param>
		public ObexService(ushort bufferSize, ObexServiceType obexServiceType, string name, string description, ObexFolder rootFolder) : this(obexServiceType, name,description,rootFolder)
		{
			// The buffer size is a static field, so building any instance with this constructor
			// changes MaxBufferSize for every instance.
			m_maxBufferSize = bufferSize;
		}
		#endregion // constructors

		#region public methods
		/// <summary>
		/// Gets the ObexFTP serice buffer size.
		/// </summary>
		/// <value>The max buffer size.</value>
		public static ushort MaxBufferSize
		{
			get
			{
				return m_maxBufferSize;
			}
		}

		/// <summary>
		/// The root folder of the service
		/// </summary>
		public static ObexFolder RootFolder
		{
			get { return m_rootFolder; }
		}

		/// <summary>
		/// Starts this instance.
		/// </summary>
		public void Start()
		{
			try
			{
				// Handlers are detached before being added, so each is attached only once.
				m_service.Advertised -= new BlueToolsEventHandler(OnAdvertised);
				m_service.Deadvertised -= new BlueToolsEventHandler(OnDeadvertised);
				m_service.ClientConnected -= new BlueToolsEventHandler(OnClientConnected);
				m_service.ClientDisconnected -= new BlueToolsEventHandler(OnClientDisconnect);
				m_service.Advertised += new BlueToolsEventHandler(OnAdvertised);
				m_service.Deadvertised += new BlueToolsEventHandler(OnDeadvertised);
				m_service.ClientConnected += new BlueToolsEventHandler(OnClientConnected);
				m_service.ClientDisconnected += new BlueToolsEventHandler(OnClientDisconnect);
	
				m_network.Server.Advertise(m_service);
			}
			catch (Exception exc)
			{
				throw exc;
			}
		}

		/// <summary>
		/// Stops this instance.
		/// </summary>
		public void Stop()
		{
			try
			{
				// Sending Service Unavailable to all clients
				IDictionaryEnumerator enumerator = m_obexSessions.GetEnumerator();
				// Shuts down each session still in the table before the service stops being
				// advertised.
				while (enumerator.MoveNext())
				{	
					((ObexServiceSession)enumerator.Value).Shutdown();	
				}
				m_network.Server.Deadvertise(m_service);
			}
			catch (Exception exc)
			{
				throw exc;
			}
		}


		/// <summary>
		/// OnConnectRequest
		/// </summary>
		public virtual Response OnConnectRequest(ObexSession obexSession)
		{
			//	Allow all connections by default

			return Response.SUCCESS;
		}


		/// <summary>
		/// OnDisconnectRequest
		/// </summary>
		public virtual Response OnDisconnectRequest(ObexSession obexSession)
		{
			try
			{
				//	Remove the session 
				if(m_obexSessions.ContainsKey(obexSession.ConnectionID))
					m_obexSessions.Remove(obexSession.ConnectionID);
			}
			catch (Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.INTERNAL_SERVER_ERROR;
			}

			return Response.SUCCESS;
		}


		/// <summary>
		/// OnSetPathRequest
		/// </summary>
		public virtual Response OnSetPathRequest(ObexSession obexSession, ObexFolder folderToChangeTo)
		{
			try
			{
				// Return not found if the specified path does not exist
				if(folderToChangeTo.Path != "")
				{
					if(!IsWithinRootFolder(folderToChangeTo.Path))
						return Response.DENIED;

					DirectoryInfo dirInfo = new DirectoryInfo(folderToChangeTo.Path);
					if(dirInfo.Exists)
						obexSession.CurrentFolder = folderToChangeTo;
					else
						return Response.NOT_FOUND;
				}
				else
					return Response.DENIED;
			}
			catch (Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.INTERNAL_SERVER_ERROR;
			}

			return Response.SUCCESS;
		}


		/// <summary>
		/// OnCreateFolderRequest method
		/// </summary>
		public virtual Response OnFolderCreateRequest(ObexSession obexSession, ObexFolder folder)
		{
			try
			{
				// The containment check runs before the directory is created, so nothing is
				// created outside the shared root.
				if(!IsWithinRootFolder(folder.Path))
					return Response.DENIED;

				Directory.CreateDirectory(folder.Path);
				// A new folder becomes the session's current folder, so a later listing shows its
				// contents.
				obexSession.CurrentFolder = folder;
			}
			catch (DirectoryNotFoundException dExc)
			{
				OnOBEXServerException(obexSession, this, dExc);
				return Response.NOT_FOUND;
			}
			catch (FileNotFoundException fExc)
			{
				OnOBEXServerException(obexSession, this, fExc);
				return Response.NOT_FOUND;
			}
			catch (System.Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.INTERNAL_SERVER_ERROR;
			}

			return Response.SUCCESS;
		}


		/// <summary>
		/// OnDeleteRequest method
		/// </summary>
		public virtual Response OnDeleteRequest(ObexSession obexSession, ObexFolderItem folderItem)
		{
			try
			{
				if(!IsWithinRootFolder(folderItem.Path))
					return Response.DENIED;

				// Check if Path is a folder
				DirectoryInfo dirInfo = new DirectoryInfo(folderItem.Path);
				// A folder is deleted with everything inside it; a directory is tested first, then
				// a file, and a path that is neither returns NOT_FOUND.
				if(dirInfo.Exists)
				{			
					Directory.Delete(folderItem.Path, true);
					return Response.SUCCESS;
				}
			
				// Check if Path is a file
				FileInfo fileInfo = new FileInfo(folderItem.Path);
				if(fileInfo.Exists)
				{	
					File.Delete(folderItem.Path);
					return Response.SUCCESS;
				}
			
				// Not Found
				return Response.NOT_FOUND;
			}
			catch (Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.INTERNAL_SERVER_ERROR;
			}
		}

		/// <summary>
		/// OnGetPathRequest method
		/// </summary>
		public virtual Response OnGetPathRequest(ObexSession obexSession, ObexFolderContent folderContent)
		{
		
			// Current folder is to be used for listing the contents
			try
			{
				// The listing always comes from the session's current folder; files are added
				// before folders.
				DirectoryInfo dirInfo = new DirectoryInfo(obexSession.CurrentFolder.Path);
				if(dirInfo.Exists)
				{
					// Files
					FileInfo[] fileInfo = dirInfo.GetFiles();
					foreach(FileInfo fileInfoItem in fileInfo)
					{
						if(fileInfoItem.Exists)
						{
							ObexFile obexFileItem = new ObexFile(fileInfoItem.Name, fileInfoItem.FullName);
							obexFileItem.Size = fileInfoItem.Length;
							obexFileItem.Created = fileInfoItem.CreationTime;
							obexFileItem.Accessed = fileInfoItem.LastAccessTime;
							obexFileItem.Modified = fileInfoItem.LastWriteTime;
							
							folderContent.Add(obexFileItem);
						}
					}

					// Folders
					DirectoryInfo[] dirInfos = dirInfo.GetDirectories();
					foreach(DirectoryInfo folder in dirInfos)
					{	
						if(folder.Exists)
						{
							ObexFolder obexFolder = new ObexFolder(folder.Name, folder.FullName);
							obexFolder.Created = folder.CreationTime;
							obexFolder.Accessed = folder.LastAccessTime;
							obexFolder.Modified = folder.LastWriteTime;

							folderContent.Add(obexFolder);
						}
					}
				}
				else
				{
					// The folder was not found
					return Response.NOT_FOUND;
				}
			}
			catch (Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				// Listing failures are reported to the client as DENIED, not INTERNAL_SERVER_ERROR
				// as in the other handlers.
				return Response.DENIED;	
			}

			// Success here is ACCEPTED, unlike the SUCCESS returned by the other handlers.
			return Response.ACCEPTED;
		}


		/// <summary>
		/// OnGetFileRequest method
		/// </summary>
		/// <param name="obexSession">The session of the requesting client.</param>
		/// <param name="file">A File object for specifying the file to read.</param>
		/// <param name="outStream">A Stream for writing data and/or control octets</param>
		/// <returns>A response object</returns>
		public virtual Response OnGetRequest(ObexSession obexSession, ObexFile file, ObexStream outStream)
		{
			try
			{
				// Close filestreams if still opened
				if(m_FileStreams.ContainsKey(obexSession.ConnectionID))
				{
					((FileStream)m_FileStreams[obexSession.ConnectionID]).Close();
					m_FileStreams.Remove(obexSession.ConnectionID);
				}
	
				if(!IsWithinRootFolder(file.Path))
					return Response.DENIED;

				FileInfo fi = new FileInfo(file.Path);

				if(fi.Exists)
				{
					file.Size = fi.Length;

					FileStream fStream = new FileStream(file.Path, FileMode.Open, FileAccess.Read);
					
					// The open stream is recorded under the connection id so that OnAbortRequest,
					// or the next get or put on the same session, can close it. The entry stays in
					// the table after the transfer ends.
					m_FileStreams.Add(obexSession.ConnectionID, fStream);

					// Write data from the file to the OBEX stream
					byte[] data = new byte[obexSession.ClientBufferSize-7];
					int nbrOfBytesRead = 0;

					// Every pass checks Abort before reading, so an abort stops the copy between
					// chunks. Leaving the loop that way closes only the file, leaves the OBEX
					// stream open and still reports SUCCESS.
					while(outStream.Abort == false)
					{
						nbrOfBytesRead = fStream.Read(data, 0, data.Length);
						if(nbrOfBytesRead > 0)
						{
							// Write data to the OBEX stream
							outStream.Write(data, 0, nbrOfBytesRead);
						}
						else
						{
				
							// Job done
							// Close the file and the stream
							fStream.Close();
							outStream.CloseStream();									
							return Response.SUCCESS;
						}
					}
					fStream.Close();
				}
				else
				{
					// The file was not found
					return Response.NOT_FOUND;
				}
			}
			catch (Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.INTERNAL_SERVER_ERROR;	
			}

			return Response.SUCCESS;
		}


		/// <summary>
		/// OnPutFileRequest method
		/// </summary>
		/// <param name="obexSession">The session of the sending client.</param>
		/// <param name="file">A File object for specifying the file to write</param>
		/// <param name="inStream">A Stream for reading data and/or control octets</param>
		/// <returns>A response object</returns>
		public virtual Response OnPutRequest(ObexSession obexSession, ObexFile file, ObexStream inStream)
		{
			try
			{
				// Check if we have an old stream open. 
				// Close it if it is open.
				if(m_FileStreams.ContainsKey(obexSession.ConnectionID))
				{
					((FileStream)m_FileStreams[obexSession.ConnectionID]).Close();
					m_FileStreams.Remove(obexSession.ConnectionID);
				}
				
				if(!IsWithinRootFolder(file.Path))
					return Response.DENIED;

				// Remove pre-existing file with the same name
				FileInfo fi = new FileInfo(file.Path);
				// An existing file of that name is removed before writing, so the upload replaces
				// it. If it cannot be deleted the client gets DENIED instead of having new bytes
				// written over part of the old content.
				if(fi.Exists)
				{
					try
					{
						fi.Delete();					
					}
					catch(Exception exc)
					{
						OnOBEXServerException(obexSession, this, exc);
						return Response.DENIED;		
					}

				}
		
				FileStream fStream = new FileStream(file.Path, FileMode.OpenOrCreate, FileAccess.Write);
				
				// Add a reference for the FileStream
				m_FileStreams.Add(obexSession.ConnectionID, fStream);
				
				// Read data from OBEX stream and write it to the file stream
				byte[] data = new byte[obexSession.ClientBufferSize-7];
					
				while(inStream.Abort == false)
				{
					try
					{
						int nbrOfBytesRead = 0;
						nbrOfBytesRead = inStream.Read(data, 0, data.Length);
						// A zero-byte read neither writes nor ends the transfer; only a negative
						// count means the sender has finished, and that is the only path that
						// returns SUCCESS.
						if(nbrOfBytesRead > 0)
						{
							fStream.Write(data, 0, nbrOfBytesRead);
						}
						else if(nbrOfBytesRead < 0)
						{
							// Job done
							// Close the file stream
							fStream.Close();
							
							return Response.SUCCESS;
						}
					}
					catch(Exception exc)
					{
						OnOBEXServerException(obexSession, this, exc);
						fStream.Close();
						return Response.INTERNAL_SERVER_ERROR;		
					}
				}
			}
			catch (IOException exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.BAD_REQUEST;
			}
			catch (Exception exc)
			{
				OnOBEXServerException(obexSession, this, exc);
				return Response.INTERNAL_SERVER_ERROR;	
			}

			// Reached only when the client aborts mid-upload; the file stream stays open in the
			// table until OnAbortRequest or the next transfer closes it.
			return Response.INTERNAL_SERVER_ERROR;
		}

		/// <summary>
		/// OnAbortRequest method
		/// </summary>
		/// <returns>A response object</returns>
		public virtual Response OnAbortRequest(ObexSession obexSession)
		{
			if(m_FileStreams.ContainsKey(obexSession.ConnectionID))
			{
				FileStream fileStream = (FileStream)m_FileStreams[obexSession.ConnectionID];
				m_FileStreams.Remove(obexSession.ConnectionID);
				fileStream.Close();
			}
			
			// Nothing more to do
			return Response.SUCCESS;
		}

		/// <summary>
		/// Called when there are problems on my ObexServiceSessions
		/// </summary>
		/// <param name="obexSession"></param>
		/// <param name="sender">The object where the event handler is attached.</param>
		/// <param name="exception">The exception that was thrown</param>
		public virtual void OnOBEXServerException(ObexSession obexSession, object sender, Exception exception)
		{	
			// Check if the exception thrown was a ObexException
			// run the correct code on that basis

			if(exception.GetType() == typeof(ObexException))
			{		
				ObexException obexException = (ObexException)exception;

				// Only a StreamError drops the session from the table, and only when the sender is
				// a session object; other error codes are ignored.
				switch (obexException.ErrorCode)
				{
					case ErrorCode.StreamError:
						ObexServiceSession obexServiceSession = sender as ObexServiceSession;
						if (obexServiceSession != null && m_obexSessions.Contains(obexServiceSession.ConnectionID))
						{
							m_obexSessions.Remove(obexServiceSession.ConnectionID);
						}
						break;

				}
			}
			else			
			{
				// Any exception that is not an ObexException is only written to the console.
				System.Console.WriteLine(exception.Message);				
			}
		}

		#endregion // public methods

		#region Private methods

		/// <summary>
		/// Checks that a path lies inside the root folder of the service
		/// </summary>
		private bool IsWithinRootFolder(string path)
		{
			// A path counts as inside only if its full form equals the root or starts with the
			// root plus one separator, compared without case; trimming the root's trailing
			// separators keeps "C:\share\" and "C:\share" equal. Any ".." segment is refused
			// outright, and the separator suffix stops a sibling such as "C:\shared" from matching
			// the root "C:\share".
			string root = new DirectoryInfo(m_serviceRootFolder.Path).FullName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
			string full = new FileInfo(path).FullName;
			foreach (string part in full.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
			{
				if (part == "..")
					return false;
			}
			return String.Compare(full, root, true) == 0
				|| full.ToLower().StartsWith(root.ToLower() + Path.DirectorySeparatorChar);
		}

		/// <summary>
		/// Called when the service is advertised
		/// </summary>
		private void OnAdvertised(object sender, BlueToolsEventArgs eventArgs)
		{
			string guid = m_service.ServiceRecord.ServiceClassIDList[0].GUID.ToString();
		}

		/// <summary>
		/// Called when the service is deadvertised.
		/// </summary>
		private void OnDeadvertised(object sender, BlueToolsEventArgs eventArgs)
		{
		}

		/// <summary>
		/// Called when a Bluetooth device has connected to our service
		/// </summary>
		private void OnClientConnected(object sender, BlueToolsEventArgs eventArgs)
		{
			// The lock serialises clients connecting at the same moment, so two Adds to the
			// session table cannot overlap.
			lock(this.m_oLockObject) 
			{
				ConnectionEventArgs args = (ConnectionEventArgs)eventArgs;

				// Create just one instance of Service session when a client connects
				// Needed since this will just be an ongoing session
				// Must remove the ServiceSession when the client disconnects
		
				ObexServiceSession obexServiceSession = new ObexServiceSession(args.Session, m_serviceRootFolder, m_obexServiceType);

				// Store the instance to the hashtable list
				// The session's connection id is used as key

				ObexSession obexSession = new ObexSession(m_serviceRootFolder, args.Session.RemoteDevice);					
				// The key comes from a fresh ObexSession, and Add throws if that id is already
				// present.
				m_obexSessions.Add(obexSession.ConnectionID, obexServiceSession);
				

				// Connect eventhandlers
				obexServiceSession.OnConnectRequest += new ObexServiceSession.ObexServiceConnectionEventHandler(this.OnConnectRequest);
				obexServiceSession.OnDisconnectRequest += new ObexServiceSession.ObexServiceConnectionEventHandler(this.OnDisconnectRequest);
				obexServiceSession.OnAbortRequest += new ObexServiceSession.ObexServiceConnectionEventHandler(this.OnAbortRequest);
		
				obexServiceSession.OnSetPathRequest += new ObexServiceSession.ObexServiceFolderModifyEventHandler(this.OnSetPathRequest);
				obexServiceSession.OnGetPathRequest += new ObexServiceSession.ObexServiceFolderTransferEventHandler(this.OnGetPathRequest);
				obexServiceSession.OnFolderCreateRequest += new ObexServiceSession.ObexServiceFolderModifyEventHandler(this.OnFolderCreateRequest);
		
				obexServiceSession.OnPutRequest += new ObexServiceSession.ObexServiceFileTransferEventHandler(this.OnPutRequest);
				obexServiceSession.OnGetRequest += new ObexServiceSession.ObexServiceFileTransferEventHandler(this.OnGetRequest);
		
				obexServiceSession.OnDeleteRequest += new ObexServiceSession.ObexServiceDeleteEventHandler(this.OnDeleteRequest);

				obexServiceSession.OnOBEXServerException += new ObexServiceSession.ObexServiceErrorHandler(this.OnOBEXServerException);
		
				obexServiceSession.Start();
			}
		}

		/// <summary>
		/// Method that handles that a client disconnects from our service.
		/// </summary>
		private void OnClientDisconnect(object sender, BlueToolsEventArgs eventArgs)
		{
			//	Removing the ObexServiceSession object
			ConnectionEventArgs args = (ConnectionEventArgs)eventArgs;
			// Removal looks sessions up by the hash of the remote device address, so it finds only
			// sessions whose connection id equals that value.
			if(m_obexSessions.ContainsKey(args.Session.RemoteDevice.Address.GetHashCode()))
			{											
				//	Shuting down the ObexServiceSession
				ObexServiceSession obexServiceSession = (ObexServiceSession)m_obexSessions[args.Session.RemoteDevice.Address.GetHashCode()];
				obexServiceSession.Shutdown();					
				m_obexSessions.Remove(args.Session.RemoteDevice.Address.GetHashCode());
			}

			//	Closing the Session 
			args.Session.Close();
		}

		#endregion // Private Methods

	}
}
