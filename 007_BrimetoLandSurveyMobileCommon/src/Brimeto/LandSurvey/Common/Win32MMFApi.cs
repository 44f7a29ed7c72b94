/*
 * Exposes kernel32 file and memory-mapped file calls to managed code through P/Invoke. A mapping
 * is usually used in the order CreateFile, CreateFileMapping or OpenFileMapping by name,
 * MapViewOfFile, FlushViewOfFile, then UnmapViewOfFile and CloseHandle on each handle. Every
 * import sets SetLastError, so Marshal.GetLastWin32Error gives the failure code after a call.
 */
using System;
using System.Runtime.InteropServices;

namespace Brimeto.LandSurvey.Common
{
    /// <summary>
    /// Win32MMFApi class provides the Win32 memory mapped file functions
    /// </summary>
    class Win32MMFApi
    {
        #region win32 mapped files

        [DllImport("kernel32", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr CreateFile(string lpFileName,
													    int dwDesiredAccess,
													    int dwShareMode,
													    IntPtr lpSecurityAttributes,
													    int dwCreationDisposition,
													    int dwFlagsAndAttributes,
													    IntPtr hTemplateFile);

        [DllImport("kernel32", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr CreateFileMapping(IntPtr hFile,
											  IntPtr lpAttributes,
											  int flProtect,
											  int dwMaximumSizeHigh,
											  int dwMaximumSizeLow,
											  String lpName);

        [DllImport("kernel32", SetLastError = true)]
        public static extern bool FlushViewOfFile(IntPtr lpBaseAddress, int dwNumBytesToFlush);

        [DllImport("kernel32", SetLastError = true)]
        public static extern IntPtr MapViewOfFile(IntPtr hFileMappingObject,
											  int dwDesiredAccess,
											  int dwFileOffsetHigh,
											  int dwFileOffsetLow,
											  int dwNumBytesToMap);

        [DllImport("kernel32", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr OpenFileMapping(int dwDesiredAccess,
										    bool bInheritHandle,
										    String lpName);

        [DllImport("kernel32", SetLastError = true)]
        public static extern bool UnmapViewOfFile(IntPtr lpBaseAddress);

        [DllImport("kernel32", SetLastError = true)]
        public static extern bool CloseHandle(IntPtr handle);

        #endregion
    }
}
