using System;

namespace Privitix.Protocols.AT
{
	/// <summary>
	/// The delegate of the ATTransporter events.
	/// </summary>
	public delegate void ATEventHandler( object sender, ATEventArgs e );

	/// <summary>
	/// A reply, or a part of one, of an AT command.
	/// </summary>
	public class ATEventArgs : EventArgs
	{
		/// <summary>Constructs an instance for one part of a reply.</summary>
		public ATEventArgs( string result )
		{
			m_result = result;
			m_resultArray = new string[] { result };
		}

		/// <summary>Constructs an instance for a whole reply, in the parts it was read in.</summary>
		public ATEventArgs( string[] resultArray )
		{
			m_resultArray = resultArray;
			m_result = String.Concat( resultArray );
		}

		/// <summary>The text: the part, or the whole reply joined.</summary>
		public string Result
		{
			get { return m_result; }
		}

		/// <summary>The parts of the reply as they were read.</summary>
		public string[] ResultArray
		{
			get { return m_resultArray; }
		}

		private string m_result;
		private string[] m_resultArray;
	}

	/// <summary>
	/// An error of an asynchronous AT operation.
	/// </summary>
	public class ATErrorEventArgs : ATEventArgs
	{
		public ATErrorEventArgs( string message ) : this( ATErrorCodeType.SystemException, message )
		{
		}

		public ATErrorEventArgs( string message, Exception exception ) : this( ATErrorCodeType.SystemException, message )
		{
			m_exception = exception;
		}

		public ATErrorEventArgs( ATErrorCodeType errorCode, string message ) : base( message )
		{
			m_errorCode = errorCode;
		}

		public ATErrorCodeType ErrorCode
		{
			get { return m_errorCode; }
		}

		/// <summary>The exception behind the error, if any.</summary>
		public Exception Exception
		{
			get { return m_exception; }
		}

		private ATErrorCodeType m_errorCode;
		private Exception m_exception;
	}

	/// <summary>
	/// Holds a handler and its arguments so the event can be raised later through an
	/// EventHandler-shaped call, such as Control.Invoke.
	/// </summary>
	internal class ATEventDispatcher
	{
		private ATEventArgs m_EventArgs;
		private ATEventHandler m_EventHandler;

		public ATEventDispatcher( ATEventHandler atEvent, ATEventArgs atEventArgs )
		{
			m_EventArgs = atEventArgs;
			m_EventHandler = atEvent;
		}

		internal void Dispatch( object sender, EventArgs evt )
		{
			if( m_EventHandler != null )
				m_EventHandler( sender, m_EventArgs );
		}
	}
}
