using System.IO;
using System.Threading;

namespace Privitix.Protocols.Obex.FTPClient
{
	/// <summary>
	/// Class wrapping a thread to be able to run and shutdown the thread.
	/// </summary>
	internal class ThreadWrapper
	{
		FileBrowser m_filebrowser = null;
		EventQueue m_queueEvent=null;
		CleanUpHandler m_CleanUp =null;
		/// <summary>
		/// Set by Push and Connect and reused by every later operation, so the other operations
		/// assume one of these has already run.
		/// </summary>
		System.IO.Stream m_streamObexStream=null;

		/// <summary>
		/// Create an instance of a ThreadWrapper.
		/// </summary>
		/// <param name="filebrowser">The FileBrowser performing the operations.</param>
		/// <param name="obexStream">The stream to the Obex server.</param>
		/// <param name="eventQueue">The event queue the ThreadWrapper is located in.</param>
		/// <param name="CleanUp">A method that should be invoked when operation is completed.</param>
		public ThreadWrapper(FileBrowser filebrowser, System.IO.Stream obexStream, EventQueue eventQueue, CleanUpHandler CleanUp)
		{
			m_filebrowser = filebrowser;
			m_CleanUp = CleanUp;
			m_streamObexStream=obexStream;
			m_queueEvent = eventQueue;
		}

		/// <summary>
		/// Run an event and handle it.
		/// </summary>
		/// <param name="obexevent">The event to run.</param>
		public void DoEvents(ObexQueueEvent obexevent)
		{
			if(obexevent.synchronized)
			{
				// Runs inline, so the FileBrowser call and CleanUp both finish before DoEvents
				// returns.
				this.Run(obexevent);
			}
			else
			{
				// Runs on a pool thread, and CleanUp then starts the next queued operation from
				// that thread.
				ThreadPool.QueueUserWorkItem(new WaitCallback(Run), obexevent);
			}
		}

		private void Run(object obj)
		{
			ObexQueueEvent obexevent = (ObexQueueEvent)obj;
			System.IO.Stream streamLocal=null;
			string strLocal=null;
			try
			{
			switch(obexevent.operation)
			{
				// The parameters are positional: Push expects [obex stream, local stream, name],
				// Connect expects [obex stream], Get and Put expect [local stream, name], and
				// Delete, SetPath and CreateDirectory expect [name]. A wrong cast throws, and
				// CleanUp still runs afterwards.
				case(StatusCode.Push):
					m_streamObexStream= (System.IO.Stream)obexevent.param[0];
					streamLocal = (System.IO.Stream)obexevent.param[1];
					strLocal = (string)obexevent.param[2];
					m_filebrowser.PushToOPP(m_streamObexStream, streamLocal, strLocal, obexevent.synchronized);
					break;
				case(StatusCode.Connect):
					m_streamObexStream= (System.IO.Stream)obexevent.param[0];
					m_filebrowser.ConnectToObexServer(m_streamObexStream, obexevent.synchronized);
					break;

				case(StatusCode.Delete):
					strLocal = (string)obexevent.param[0];
					m_filebrowser.DeleteFile(strLocal, obexevent.synchronized, m_streamObexStream);
					break;
	
				case(StatusCode.Disconnect):
					m_filebrowser.DisconnectFromObexServer(obexevent.synchronized, m_streamObexStream);
					break;
	
				case(StatusCode.Get):
					streamLocal = (System.IO.Stream)obexevent.param[0];
					strLocal = (string)obexevent.param[1];
					m_filebrowser.ReceiveFile(streamLocal, strLocal, obexevent.synchronized, m_streamObexStream);
					break;
	
				case(StatusCode.Put):
					streamLocal = (System.IO.Stream)obexevent.param[0];
					strLocal = (string)obexevent.param[1];
					m_filebrowser.SendFile(streamLocal, strLocal, obexevent.synchronized, m_streamObexStream);
					break;
	
				case(StatusCode.SetPath):
					strLocal = (string)obexevent.param[0];
					m_filebrowser.SetCurrentDirectory(strLocal, obexevent.synchronized, m_streamObexStream);
					break;
	
				case(StatusCode.CreateDirectory):
					strLocal = (string)obexevent.param[0];
					m_filebrowser.CreateSubDirectory(strLocal, obexevent.synchronized, m_streamObexStream);
					break;
	
				case(StatusCode.GetPath):
					m_filebrowser.GetCurrentDirectory(obexevent.synchronized, m_streamObexStream);
					break;
	
				// Abort does nothing here apart from running CleanUp.
				case(StatusCode.Abort):
					break;
			}
			}
			catch(System.Exception)
			{
				// On a pool thread there is no caller to receive the exception.
				if(obexevent.synchronized)
					throw;
			}
			finally
			{
				// CleanUp runs whether the operation returns normally or throws, so Busy is cleared.
				if(m_CleanUp!=null)
					m_CleanUp();
			}
		}
	}
}
