/*
 * Holds the English message texts that the SMS classes put into exceptions; some are composite
 * format strings with a single {0} slot.
 */
namespace Privitix.Protocols.SMS
{
	/// <summary>
	/// Each member is an internal static string field, so the texts are read by name without an
	/// instance. SMSEventArgs, SMSMessageEventArgs and the SMSMessage constructor and setters pass
	/// ErrorNullString to ArgumentNullException when a required argument is null.
	/// </summary>
	internal class SMSTextMessages
	{	
		//SMSProtocol Errors
		internal static string ErrorSendingDeviceError = "Unable to send message. Device responded with an error: {0} .\nTry restarting the device.";
		/// <summary>
		/// Names no cause of its own and sends the reader to the inner exception, so it suits
		/// constructors that also take one.
		/// </summary>
		internal static string ErrorSendingException = "Unable to send message. For more info see inner exception.";
		/// <summary>
		/// When passed to String.Format, {0} is replaced by the first argument.
		/// ErrorSendingDeviceError, ErrorPhoneNumberIncorrect, ErrorReading and ErrorInvalidNumber
		/// use the same single-slot pattern.
		/// </summary>
		internal static string ErrorCommunicating = "Error communicating with the remote device. {0} .\nTry restarting the device.";
		internal static string ErrorNoConnection = "Not connected to a stream." ;
		internal static string ErrorAlreadyConnected = "Already connected to a stream.";
		internal static string ErrorUnkownFormat = "Message format is uknown/unsupported";
		internal static string ErrorPhoneNumberIncorrect = "Device not accepting to send SMS or phone number incorrect. {0}";
		internal static string ErrorNullStream = "The given service stream argument is equal to null."; 
		internal static string ErrorNullString = "The given message string is equal to null.";
		/// <summary>
		/// Message indexes start at 1, so 0 is already out of range.
		/// </summary>
		internal static string ErrorMessageIndex = "Message index cannot be less than 1.";
		internal static string ErrorNullArgument = "The given argumnet(s) is null.";
		internal static string ErrorUnableToConnect = "This exception can be thrown if for example the remote device is not turn on or is not responding properly. It could also be due to an error with the service stream. See inner exception for more information.";
		/// <summary>
		/// Holds exactly the same text as ErrorUnableToConnect, so the two can't be told apart by
		/// message alone.
		/// </summary>
		internal static string ErrorUnableToDisConnect = "This exception can be thrown if for example the remote device is not turn on or is not responding properly. It could also be due to an error with the service stream. See inner exception for more information.";
		internal static string ErrorReading = "There was an error message when reading from the device. Device responded with an error: {0}";
		internal static string ErrorSystemException = "An internal exception was thrown. This could be because the stream has been closed bythe remote device. See inner exception for more info.";
		internal static string ErrorTimeout = "The remote device did not respond in reasonable enough time. Check if the device supports AT commands via the serial port and/or dial up networking. Make sure that it is bonded and try restarting it.";
		internal static string ErrorEmptyMessage = "Empty message or non supported format.";
		internal static string ErrrorTextModeNotSupported = "Text mode not supported on this device. Try binary mode.";
		internal static string ErrorTextBinary = "This device does not support text mode or binary mode.";
		internal static string ErrorNotCompleted ="An operation is started but has not completed. For example, a ReadSMSAsyncis called but the SMSReadMessageCompleted event handler has not been called before a newReadSMSAsync is called.";
		internal static string ErrorInvalidNumber = "The phone number is invalid. Use numbers only. (Except beginning +): {0}";
	}
}
