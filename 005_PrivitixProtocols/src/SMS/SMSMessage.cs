using System;
namespace Privitix.Protocols.SMS
{
	/// <summary>
	/// An SMS message.
	/// </summary>
	public class SMSMessage
	{	
		/// <summary>
		/// Constructs a new SMSMessage.
		/// </summary>
		public SMSMessage()
		{
			// Assigned before m_maxLength is set, while the limit is still 0; this works only
			// because an empty string never needs truncating.
			TextMessage = "";
			Status=SMSStatus.Empty;
			// Texts longer than this are cut in the TextMessage setter, not rejected.
			m_maxLength =160;
			// The default DateTime means "not set", and the Date setter leaves it unchanged.
			Date= new DateTime();
		}
		/// <summary>
		/// Constructs a new SMSMessage for the given phonenumber and with the given textmessage.
		/// </summary>
		/// <exception cref="System.ArgumentNullException">Thrown when a parameter is null.</exception>
		/// <param name="textMessageString">The text message that should be sent.</param>
		/// <param name="phoneNumber">The phone number to send the text message to.</param>
		public SMSMessage( string textMessageString, PhoneNumber phoneNumber )
			: this()
		{
			if( textMessageString ==null || phoneNumber == null )
			{
				throw new ArgumentNullException( SMSTextMessages.ErrorNullString );
			}
			this.TextMessage = textMessageString;
			this.Number = phoneNumber;
		}
		
		/// <summary>
		/// The text message of the SMSMessage instance.
		/// </summary>
		public string TextMessage
		{
			get
			{
				return m_textMessage;
			}
			set
			{
					// Null is rejected, but over-long text is silently truncated to m_maxLength
					// characters.
					if( value ==null )
					{
						throw new ArgumentNullException( SMSTextMessages.ErrorNullString );
					}
					if( value.Length > m_maxLength )
					{
						m_textMessage = value.Substring( 0, m_maxLength );
					}
					else
					{
						m_textMessage = value;
					}
			}
			
		}

		/// <summary>
		/// The phone number of the SMSMessage instance.
		/// </summary>
		public PhoneNumber Number
		{
			get
			{
				return m_number;
			}
			set
			{
					if( value ==null )
					{
						throw new ArgumentNullException( SMSTextMessages.ErrorNullString );
					}
					m_number = value;
			}
			
		}

		/// <summary>
		/// The date of when this message was read.
		/// </summary>
		public DateTime Date
		{
			get
			{
				return m_strDate;
			}
			set
			{
				m_strDate = value;
				// A two-digit year is widened: year 5 becomes 2005, year 95 becomes 1995. A default
				// DateTime is left untouched so it can keep meaning "not set".
				if( m_strDate != new DateTime() && m_strDate.Year < 100 )
				{
					if( m_strDate.Year < 90 )
					{
						m_strDate = m_strDate.AddYears(2000);
					}
					else
					{
						m_strDate=m_strDate.AddYears( 1900 );
					}
				}
			}
		}
		
		/// <summary>
		/// The status of the Message.
		/// </summary>
		public SMSStatus Status
		{
			get
			{
				return m_strStatus;
			}
			set
			{
				m_strStatus = value;
			}
		}

		/// <summary>
		/// The index/position of this message on the device. This is useful when deleting messages
		/// or when specifying which message to send. Recommended that it is only assigned the value
		/// when the message have been read by the method. SMSReadMessage.
		/// </summary>
		public int Pos
		{
			get
			{
				return m_iPos;
			}
			set
			{
				m_iPos =value;
			}
		}
		
		private int m_maxLength;
		private string m_textMessage;
		private PhoneNumber m_number;
		private DateTime m_strDate;
		private int m_iPos;
		private SMSStatus m_strStatus = SMSStatus.Empty;
		
		/// <summary>
		/// Return the TextMessage of the SMSMessage instance.
		/// </summary>
		/// <returns>The message as TextMessage</returns>
		public override string ToString()
		{
			return m_textMessage;
		}

		/// <summary>The GSM 7-bit default alphabet: a character's position is its code.</summary>
		private const string GsmAlphabet = "@£$¥èéùìòÇ\nØø\rÅåΔ_ΦΓΛΩΠΨΣΘΞ ÆæßÉ !\"#¤%&'()*+,-./0123456789:;<=>?¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà";

		/// <summary>
		/// Replaces each character with its index in the lookup table, so the string keeps its
		/// length but holds table positions instead of characters.
		/// </summary>
		internal void ConvMessageToSMS_ASCII()
		{
			string lookup = GsmAlphabet;

			int iPos=0;
			char[] content = new char[m_textMessage.Length];
			for( int iCounter = 0; iCounter < m_textMessage.Length; iCounter = iCounter +1 )
			{
				// Spaces are copied through unchanged rather than looked up.
				if( m_textMessage[ iCounter ] != ' ' )
				{
					iPos = lookup.IndexOf( m_textMessage[ iCounter ] );
					// A character missing from the table leaves its slot as the default '\0', so
					// the length stays the same and nothing is removed.
					if( iPos != -1 )
					{
						content[iCounter]= (char)iPos;
					}
					else
					{
						//ignore the char.
					}
				}
				else
				{
					content[iCounter]=' ';
				}
			}
			m_textMessage = new string( content );
		}

		/// <summary>
		/// Reverses ConvMessageToSMS_ASCII by using each character's code as an index into the same
		/// table. Every code must be smaller than the table length, or the indexing throws
		/// IndexOutOfRangeException.
		/// </summary>
		internal void ConvMessageTo8bitASCII()
		{
			string lookup = GsmAlphabet;

			char[] look = lookup.ToCharArray();
			char[] content = new char[m_textMessage.Length];
			
			for( int iCounter = 0; iCounter < m_textMessage.Length; iCounter = iCounter +1 )
			{
				char current = m_textMessage[ iCounter ];
				content[ iCounter ] = look[ (int)current ];
			}
			m_textMessage = new string( content );
		}

	}
}
