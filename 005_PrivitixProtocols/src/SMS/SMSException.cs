using System;

namespace Privitix.Protocols.SMS
{
	/// <summary>
	/// Class SMS Exception. Contains property for the Error code related to sms.
	/// </summary>
	public class SMSException : System.ApplicationException 
	{
	
		/// <summary>
		/// Constructs an SMSException instance.
		/// </summary>
		public SMSException() : base()
		{
			// Only the parameterless constructor sets NotSet explicitly; the others take the code
			// from the caller.
			ErrorCode = ErrorCodeType.NotSet;
		}
		/// <summary>
		/// Constructs an SMSException instance with a specified SMS error type.
		/// </summary>
		/// <param name="ErrorCode">An SMS error type</param>
		public SMSException( ErrorCodeType ErrorCode ) : base()
		{	
			this.ErrorCode = ErrorCode;
		}
		/// <summary>
		/// Constructs an SMSException instance with a specified SMS error type and message.
		/// </summary>
		/// <param name="ErrorCode">An SMS error type</param>
		/// <param name="Message">A message</param>
		public SMSException( ErrorCodeType ErrorCode, string Message ) : base( Message )
		{	
			this.ErrorCode = ErrorCode;
		}
		/// <summary>
		/// Constructs an SMSException instance with a specified SMS error type, message and exception.
		/// </summary>
		/// <param name="ErrorCode">An SMS error type</param>
		/// <param name="Message">A message</param>
		/// <param name="InnerException">An exception</param>
		public SMSException( ErrorCodeType ErrorCode, string Message, System.Exception InnerException ) 
			: base( Message, InnerException )
		{
			this.ErrorCode = ErrorCode;
		}

		/// <summary>
		/// The SMS error code type.
		/// </summary>
		public ErrorCodeType ErrorCode
		{
			set
			{
				m_ErrorCode = value;
			}
			get
			{
				return m_ErrorCode;
			}
		}

		/// <summary>
		/// Any constructor that does not set a code leaves the enum's default value here.
		/// </summary>
		ErrorCodeType m_ErrorCode;
	}
}
