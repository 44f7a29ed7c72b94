using System;
using System.IO;

namespace Privitix.Protocols.Obex.ObjectPush
{
	/// <summary>
	/// Offers control and module for working with an ObjectPush Service
	/// </summary>
	public class ObexObjectPush
	{
		private Privitix.Protocols.Obex.FTPClient.FileBrowser m_filebrowser = null;


		/// <summary>
		/// Connect to an Object Push server
		/// </summary>
		/// <param name="timeout"></param>
		public ObexObjectPush(int timeout)
		{
			m_filebrowser = new Privitix.Protocols.Obex.FTPClient.FileBrowser();
			m_filebrowser.Timeout = timeout;
		}

		/// <summary>
		/// used to push a file in another thraed.
		/// And do not wait for it to finish
		/// </summary>
		/// <param name="input"></param>
		/// <param name="remoteName"></param>
		/// <param name="streamObex"></param>
		public void PushFileAsync(Stream input, string remoteName, Stream streamObex)
		{
			m_filebrowser.pushCommand(StatusCode.Push, new object[] {streamObex, input, remoteName}, false);
		}

		/// <summary>
		/// used to push a file
		/// </summary>
		/// <param name="input"></param>
		/// <param name="remoteName"></param>
		/// <param name="streamObex"></param>
		public void PushFile(Stream input, string remoteName, Stream streamObex)
		{
			m_filebrowser.pushCommand(StatusCode.Push, new object[] {streamObex, input, remoteName}, true);
		}

		/// <summary>
		/// Abort the current operation.
		/// </summary>
		public void Abort()
		{
			m_filebrowser.Abort();
		}


		/// <summary>
		/// Gets if this instance is waiting for the controior.
		/// </summary>
		public bool Busy{ get { return m_filebrowser.Busy; } }

		#region Get and Set properties
		/// <summary>
		/// The parent of the File Browser
		/// </summary>
		public System.Windows.Forms.Control Parent
		{
			get {return m_filebrowser.Parent;}
			set { m_filebrowser.Parent = value; }
		}
		#endregion
		#region Events

		/// <summary>
		/// Occurs when a the push entry starts sending the file
		/// </summary>
		public event ObexEventHandler PutFileBegin
		{
			add { m_filebrowser.PutFileBegin += value; }
			remove { m_filebrowser.PutFileBegin -= value; }
		}

		/// <summary>
		/// Occurs when a the push entry is done sending the file.
		/// </summary>
		public event ObexEventHandler PutFileEnd
		{
			add { m_filebrowser.PutFileEnd += value; }
			remove { m_filebrowser.PutFileEnd -= value; }
		}

		/// <summary>
		/// Occurs when data is trasfered
		/// </summary>
		public event ObexEventHandler PutFileProgress
		{
			add { m_filebrowser.PutFileProgress += value; }
			remove { m_filebrowser.PutFileProgress -= value; }
		}


		/// <summary>
		/// Occurs before disconnect
		/// </summary>
		public event ObexEventHandler DisconnectBegin 
		{
			add { m_filebrowser.DisconnectBegin += value; }
			remove { m_filebrowser.DisconnectBegin -= value; }
		}

		/// <summary>
		/// Occurs after disconnect
		/// </summary>
		public event ObexEventHandler DisconnectEnd 
		{
			add { m_filebrowser.DisconnectEnd += value; }
			remove { m_filebrowser.DisconnectEnd -= value; }
		}

		/// <summary>
		/// Occurs when a error is found
		/// </summary>
		public event ObexEventHandler Error 
		{
			add { m_filebrowser.Error += value; }
			remove { m_filebrowser.Error -= value; }
		}
		#endregion

	} // End ObexObjectPush
}
