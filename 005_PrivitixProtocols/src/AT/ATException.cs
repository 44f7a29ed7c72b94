using System;

namespace Privitix.Protocols.AT
{
	/// <summary>
	/// Class AT Exception. Contains property for the Error code related to AT.
	/// </summary>
	public class ATException : System.ApplicationException 
	{
	
		/// <summary>
		///  AT Exception constructur.
		///  Constructs an ATException instance.
		/// </summary>
		public ATException() : base()
		{
		}
		/// <summary>
		/// AT Exception constructur
		/// </summary>
		/// <param name="ErrorCode">AT Error code.</param>
		public ATException( ATErrorCodeType ErrorCode ) : base()
		{	
			// With this constructor the Message is the base default; only the code is set.
			this.ErrorCode = ErrorCode;
		}
		/// <summary>
		/// AT Exception constructur.
		/// </summary>
		/// <param name="ErrorCode">AT Error code.</param>
		/// <param name="Message">Message.</param>

		public ATException( ATErrorCodeType ErrorCode, string Message ) : base( Message )
		{	
			this.ErrorCode = ErrorCode;
		}
		/// <summary>
		/// Constructs an ATException instance with a specified message and an inner exception.
		/// </summary>
		public ATException( string message, Exception inner ) : base( message, inner )
		{
		}
		/// <summary>
		/// AT Exception constructur.
		/// </summary>
		/// <param name="ErrorCode">AT Error code.</param>
		/// <param name="Message">The error message.</param>
		/// <param name="InnerException">An inner exception instance.</param>
		public ATException( ATErrorCodeType ErrorCode, string Message, System.Exception InnerException )
			: base( Message, InnerException )
		{
			this.ErrorCode = ErrorCode;
		}

		/// <summary>
		/// Error code.
		/// </summary>
		public ATErrorCodeType ErrorCode
		{
			get
			{
				return m_ErrorCode;
			}
			set
			{
				m_ErrorCode = value;
			}
		}

		ATErrorCodeType m_ErrorCode;
	}
}
