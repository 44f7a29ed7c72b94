using System;

namespace Privitix.Protocols.Obex
{
	/// <summary>
	/// A class for passing event information
	/// </summary>
	public class ObexEventArgs : EventArgs
	{
		private EventType m_EventType;

		/// <summary>
		/// The event type
		/// </summary>
		public EventType Event { get { return m_EventType; } }

		/// <summary>
		/// Create a new event w/o any args
		/// </summary>
		/// <param name="EventType"></param>
		internal ObexEventArgs(EventType EventType)
		{
			m_EventType = EventType;
		}
	}

	/// <summary>
	/// A class for passing error information
	/// </summary>
	public class ObexErrorEventArgs : ObexEventArgs
	{
		// Declarations
		#region Declare
		private ErrorCode		m_error		= ErrorCode.NoError;
		private string			m_message	= "";
		private Exception		m_exception = null;
		#endregion
		#region Exposure

		/// <summary>
		/// The error code.
		/// </summary>
		public ErrorCode Error { get { return m_error; } }

		/// <summary>
		/// A human readable message
		/// </summary>
		public string Message { get { return m_message; } }

		/// <summary>
		/// Any underlaying system exception.
		/// </summary>
		public Exception SystemException { get { return m_exception; } }

		/// <summary>
		/// A human readable message
		/// </summary>
		public ObexErrorEventArgs(ErrorCode error, string message) : base(EventType.Error)
		{ 
			m_error		= error;
			m_message	= message;
		}

		/// <summary>
		/// Declare a complex exception message w/ a underlaying system exception
		/// </summary>
		public ObexErrorEventArgs(ErrorCode error, string message, Exception exc) : base(EventType.Error)
		{ 
			m_error		= error;
			m_message	= message;
			m_exception	= exc;
		}
		#endregion
	}

	/// <summary>
	/// A class for passing copy information
	/// </summary>
	public class ObexCopyEventArgs : ObexEventArgs
	{
		// Declarations
		#region Declare
		private long				m_position;
		private long				m_size;
		private System.IO.Stream	m_stream = null;
		#endregion
		#region Exposure
		
		/// <summary>
		/// Constructor.
		/// </summary>
		internal ObexCopyEventArgs(EventType EventType, long position, long size, System.IO.Stream stream) : base(EventType)
		{
			m_size		= size;
			m_position	= position;
			m_stream	= stream;
		}

		

		/// <summary>
		/// Stream being copied
		/// </summary>
		public System.IO.Stream Stream { get { return m_stream; } }

		/// <summary>
		/// The size of the file
		/// </summary>
		public long Size { get { return m_size; } }

		/// <summary>
		/// Amount of bytes copied
		/// </summary>
		public long Position { get { return m_position; } }
		#endregion
	}
}
