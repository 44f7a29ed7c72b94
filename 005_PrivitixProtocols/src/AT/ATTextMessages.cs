namespace Privitix.Protocols.AT
{
	/// <summary>
	/// Message texts for AT errors.
	/// </summary>
	internal class ATTextMessages
	{
		internal static string ErrorNullStream = "The given service stream argument is equal to null.";
		internal static string ErrorUnableToConnect = "Unable to connect to the service stream. See inner exception for more information.";
		internal static string ErrorUnableToDisconnect = "Unable to disconnect from the service stream.";
		internal static string ErrorNoConnection = "Not connected to a stream.";
		/// <summary>Takes the command as {0} and the reply read so far as {1}.</summary>
		internal static string ErrorReadTimeout = "The remote device did not answer the command {0} in time. Reply so far: {1}";
		/// <summary>Takes the command as {0} and the reply read so far as {1}.</summary>
		internal static string ErrorWriteTimeout = "The command {0} could not be written in time. Reply so far: {1}";
		internal static string ErrorSystemException = "An internal exception was thrown. This could be because the stream has been closed by the remote device. See inner exception for more info.";
		internal static string ErrorNotCompleted = "An operation is started but has not completed.";
		internal static string ErrorNullString = "The given command string is equal to null.";
		internal static string ErrorWriteUnexpected = "Unexpected error while writing the command. See inner exception for more info.";
		internal static string ErrorReadUnexpected = "Unexpected error while reading the reply. See inner exception for more info.";
	}
}
