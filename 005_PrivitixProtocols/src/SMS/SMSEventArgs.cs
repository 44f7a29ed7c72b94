using System;

namespace Privitix.Protocols.SMS
{	
	/// <summary>
	/// Contains generic event data for an SMS event.
	/// </summary>
	public class SMSEventArgs : EventArgs
	{
		/// <summary>
		/// Constructs a new SMSEventArgs instance.
		/// </summary>
		public SMSEventArgs()
		{
			m_strMessage ="";
		}

		/// <summary>
		/// Constructs a new SMSEventArgs instance with a specified message.
		/// </summary>
		/// <param name="message">A message</param>
		public SMSEventArgs( string message )
		{
			// Only the message overload rejects null; the parameterless constructor gives an empty
			// string.
			if( message == null )
			{
				throw new ArgumentNullException( SMSTextMessages.ErrorNullString );
			}
			m_strMessage = message;
		}

		/// <summary>
		/// The message of the event.
		/// </summary>
		public string Message
		{
			get
			{
				return m_strMessage;
			}
		}

		private string m_strMessage ="";
	}

	/// <summary>
	/// An SMS message read event.
	/// </summary>
	public class SMSMessageEventArgs : SMSEventArgs
	{
		/// <summary>
		/// Constructs a new SMSMessageEventArgs instance with a specified message.
		/// </summary>
		/// <exception cref="System.ArgumentNullException">Thrown when a parameter is null.</exception>
		/// <param name="message">A message</param>
		public SMSMessageEventArgs( SMSMessage message  )
		{
			if( message == null )
			{
				throw new ArgumentNullException( SMSTextMessages.ErrorNullString );
			}
			m_SMSMessageRead = message ;
		}
		
		/// <summary>
		/// The SMSMessage read event arguments.
		/// </summary>
		public SMSMessage SMSMessageRead
		{
			get
			{
				return m_SMSMessageRead;
			}
		}

		private SMSMessage m_SMSMessageRead;
	}
	
	/// <summary>
	/// Holds a handler and its arguments so the event can be raised later through an
	/// EventHandler-shaped call, such as Control.Invoke.
	/// </summary>
	internal class EventDispatcher
	{
		private SMSEventArgs m_EventArgs;
		private SMSEventHandler m_EventHandler;

		public EventDispatcher( SMSEventHandler smsEvent, SMSEventArgs smsEventArgs)
		{
			m_EventArgs = smsEventArgs;
			m_EventHandler = smsEvent;
		}
		
		internal void Dispatch( object sender, EventArgs evt )
		{
			// An unset handler makes Dispatch do nothing.
			if( m_EventHandler != null )
				m_EventHandler( sender, m_EventArgs );
		}
	}
}
