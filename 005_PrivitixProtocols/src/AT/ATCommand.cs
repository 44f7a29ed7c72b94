using System;

namespace Privitix.Protocols.AT
{
	/// <summary>
	/// How one kind of AT command is sent and when its reply is complete: the command patterns it
	/// stands for, the words that end its reply, and its timeout. A new instance is the default for
	/// commands without an entry of their own: a reply is expected, it ends with OK or ERROR, and
	/// each wait for the next byte is limited by the timeout.
	/// </summary>
	public class ATCommand
	{
		/// <summary>
		/// Patterns of the commands this entry stands for. A pattern matches the start of the
		/// command, letters without regard to case; "n" stands for a digit and "*" for anything.
		/// </summary>
		public string[] CommandString = new string[0];

		/// <summary>Final result codes: the reply is complete when it ends with one of them.</summary>
		public string[] TriggerWords = new string[] { "OK\r\n", "ERROR\r\n" };

		public bool TimeOutEnabled = true;

		/// <summary>Milliseconds.</summary>
		public int TimeOutTime = 10000;

		public ATCommandType Type = ATCommandType.Default;

		/// <summary>Whether the device answers the command.</summary>
		public bool ResponseExp = true;

		/// <summary>Whether one of the patterns matches the command.</summary>
		public bool Compare( string command )
		{
			foreach( string pattern in CommandString )
			{
				int i = 0;
				for( ; i < pattern.Length; i++ )
				{
					if( pattern[i] == '*' )
						return true;
					if( i >= command.Length )
						break;
					bool same = pattern[i] == 'n' ? Char.IsDigit( command[i] ) : Char.ToUpperInvariant( pattern[i] ) == Char.ToUpperInvariant( command[i] );
					if( !same )
						break;
				}
				if( i == pattern.Length )
					return true;
			}
			return false;
		}

		/// <summary>
		/// Whether the reply read so far is complete. The device's echo of the command (the
		/// terminated command as written) is skipped first, so a trigger word inside the command
		/// does not end it; a reply still inside its echo is not complete. Blanks after a trigger,
		/// as in the "\r\n> " prompt, do not count.
		/// </summary>
		public bool CheckExpectedReturn( string reply, string command )
		{
			string text = reply.TrimStart( '\r', '\n', ' ' );
			string echo = command.TrimEnd( '\r', '\n' );
			if( echo.Length > 0 && text.Length < echo.Length && echo.StartsWith( text, StringComparison.OrdinalIgnoreCase ) )
				return false;
			if( echo.Length > 0 && text.StartsWith( echo, StringComparison.OrdinalIgnoreCase ) )
				text = text.Substring( echo.Length );
			string end = text.TrimEnd( ' ' );
			foreach( string trigger in TriggerWords )
			{
				if( end.EndsWith( trigger, StringComparison.Ordinal ) )
					return true;
			}
			return false;
		}
	}

	/// <summary>The kinds of command with replies of their own.</summary>
	public enum ATCommandType
	{
		Default,
		ATDT,
		ATD,
		ATCMGS,
		ATCMGW,
		ATCMGR,
		ATCPMS
	}

	/// <summary>What went wrong in an AT operation.</summary>
	public enum ATErrorCodeType
	{
		SystemException,
		UnableToConnect,
		UnableToDisconnect,
		NoConnection,
		ReadTimeout,
		WriteTimeout,
		NotCompleted
	}
}
