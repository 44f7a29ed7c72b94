using System;
using System.Runtime.InteropServices;

namespace Norlanor
{
    /// <summary>
    /// Exception specifically for Win32 API calls.
    /// Automatically passes the return from GetLastError.
    /// </summary>
    public class PInvokeException : Exception
    {
        /// <summary>
        /// Zero when this wraps another exception rather than a Win32 failure.
        /// </summary>
        int win32APIError;

        public int Win32APIError
        {
            get
            {
                return win32APIError;
            }
        }

        /// <summary>
        /// Gets the last win32 API error and constructs an exception
        /// </summary>
        /// <param name="Message">The message to pass up</param>
        public PInvokeException(string Message)
            : base(Message + " " + GetErrorMessage(Marshal.GetLastWin32Error()))
        {
            // Read again here, so the stored code and the code in the message come from two
            // separate reads.
            win32APIError = Marshal.GetLastWin32Error();
        }

        /// <summary>
        /// Constructs an exception wrapping another exception
        /// </summary>
        /// <param name="inner">The exception to wrap</param>
        public PInvokeException(Exception inner)
            : base(inner.Message, inner)
        {
            win32APIError = 0;
        }


        /// <summary>
        /// Simply constructs an exception
        /// </summary>
        /// <param name="Message">The message to pass up</param>
        /// <param name="ErrorCode">The win32 api error to use</param>
        public PInvokeException(string Message, int ErrorCode)
            : base(Message + " " + GetErrorMessage(ErrorCode))
        {
            win32APIError = ErrorCode;
        }

        internal static string GetErrorMessage(int ErrNo)
        {
            // If this function fails, things are awfully bad,
            // so exceptions are allowed to fall through.
            IntPtr pBuf;
            // AllocateBuffer makes the system allocate pBuf. The return value is the character
            // count, or zero on failure.
            int bufLen = PInvoke.FormatMessage(
                PInvoke.FormatMessageFlags.AllocateBuffer |
                PInvoke.FormatMessageFlags.FromSystem,
                0, ErrNo, 0, out pBuf, 0, null);

            // Falls back to the raw number in decimal and hex. For example, 5 gives "Error 5
            // (0x5)".
            if (bufLen == 0)
                return string.Format("Error {0} (0x{0:X})", ErrNo);

            string RetMsg = Marshal.PtrToStringUni(pBuf, bufLen);
            // The system-allocated buffer is released once its text has been copied into a managed
            // string.
            Marshal.FreeHGlobal(pBuf);

            return RetMsg;
        }
    }
}
