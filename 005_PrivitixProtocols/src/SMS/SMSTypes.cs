using System;

namespace Privitix.Protocols.SMS
{
	/// <summary>
	/// The delegate of SMS events.
	/// </summary>
	public delegate void SMSEventHandler( object sender, SMSEventArgs e );

	/// <summary>What went wrong with an SMS.</summary>
	public enum ErrorCodeType
	{
		NotSet,
		InvalidNumber
	}

	/// <summary>The storage status of a message, as the device gives it.</summary>
	public enum SMSStatus
	{
		Empty,
		ReceivedUnread,
		ReceivedRead,
		StoredUnsent,
		StoredSent
	}

	/// <summary>
	/// A phone number: digits, with an optional leading +.
	/// </summary>
	public class PhoneNumber
	{
		/// <exception cref="SMSException">The number is not digits with an optional leading +.</exception>
		public PhoneNumber( string number )
		{
			if( number == null )
				throw new ArgumentNullException( SMSTextMessages.ErrorNullString );
			string digits = number.StartsWith( "+" ) ? number.Substring( 1 ) : number;
			if( digits.Length == 0 )
				throw new SMSException( ErrorCodeType.InvalidNumber, String.Format( SMSTextMessages.ErrorInvalidNumber, number ) );
			foreach( char c in digits )
			{
				if( c < '0' || c > '9' )
					throw new SMSException( ErrorCodeType.InvalidNumber, String.Format( SMSTextMessages.ErrorInvalidNumber, number ) );
			}
			m_number = number;
		}

		public string Number
		{
			get { return m_number; }
		}

		public override string ToString()
		{
			return m_number;
		}

		private string m_number;
	}
}
