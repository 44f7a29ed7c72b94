using System;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// An internet connection could not be made ready; Reason tells which step failed.
    /// </summary>
    public class InternetConnectionException : Exception
    {
        public enum ExceptionReason
        {
            CouldNotDeregisterBluetoothDevice,
            CouldNotObtainBluetoothAddress,
            CouldNotRegisterBluetoothDevice
        }

        private readonly ExceptionReason _reason;

        public InternetConnectionException(ExceptionReason reason)
            : base("Internet connection failed: " + reason)
        {
            _reason = reason;
        }

        public ExceptionReason Reason
        {
            get { return _reason; }
        }
    }

    /// <summary>
    /// A RAS call failed.
    /// </summary>
    public class RasException : Exception
    {
        public RasException(string message)
            : base(message)
        {
        }
    }
}
