using System;

namespace Privitix.Protocols.Obex
{
	/// <summary>
	/// The base class for Obex exceptions
	/// </summary>
	public class ObexException : ApplicationException
	{
		// Declarations
		private ErrorCode	m_error = ErrorCode.NoError;
		private Exception	m_exceptionSystem = null;

		/// <summary>
		/// Internal constructor
		/// </summary>
		internal ObexException(ErrorCode code, string message) : base(message)
		{
			m_error	= code;
		}

		/// <summary>
		/// The constructor
		/// </summary>
		public ObexException(ErrorCode code, string message, Exception exc) : base(message)
		{
			m_error				= code;
			m_exceptionSystem	= exc;
		}

		/// <summary>
		/// Returns the internal error code
		/// </summary>
		public ErrorCode ErrorCode { get { return m_error; } }
	}

	/// <summary>
	/// Timeout exception class
	/// </summary>
	public class ObexTimeoutException : ObexException
	{
		/// <summary>
		/// Constructor
		/// </summary>
		public ObexTimeoutException(ErrorCode code, string message) : base(code, message)
		{
		}
	}
}
