using System.Text;

namespace Privitix.Protocols.SMS
{
	/// <summary>
	/// Text helpers of the AT line: commands end with a carriage return and go out one byte a
	/// character.
	/// </summary>
	internal static class StringParser
	{
		/// <summary>The command with its terminating carriage return.</summary>
		internal static string AddEnd( string command )
		{
			return command + "\r";
		}

		/// <summary>One byte a character (ISO 8859-1; "?" for others), never UTF-8.</summary>
		internal static byte[] StringToByte( string text )
		{
			return Encoding.GetEncoding( "iso-8859-1" ).GetBytes( text );
		}
	}
}
