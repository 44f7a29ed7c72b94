/*
 * Reads the fixed version block of a file through Win32 version APIs and exposes its file and
 * product version parts. GetVersionInfo checks that the file exists and calls the private
 * constructor. The constructor sizes, allocates and fills an unmanaged buffer, copies out the root
 * FIXEDFILEINFO structure and frees the buffer. Each version property splits a 32-bit field into
 * its high and low 16-bit words. If the file has no version resource, or if any step fails and is
 * logged, every part reads as zero.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;

namespace Norlanor
{
    internal sealed class FileVersionInfo
    {
        #region Constants
        private const string LOGGER_NAME = "Norlanor.FileVersionInfo";
        #endregion

        #region Fields

        private string _fileName;
        private PInvoke.FIXEDFILEINFO _fixedVersionInfo;
        
        #endregion Fields

        #region " PUBLIC PROPERTIES "

        public string FileName { get { return _fileName; } }
        /// <summary>
        /// Example: a dwFileVersionMS of 0x00020005 gives major 2 and minor 5. The LS field holds
        /// the build and private parts in the same way.
        /// </summary>
        public int FileMajorPart { get { return HIWORD(_fixedVersionInfo.dwFileVersionMS); } }
        public int FileMinorPart { get { return LOWORD(_fixedVersionInfo.dwFileVersionMS); } }
        public int FileBuildPart { get { return HIWORD(_fixedVersionInfo.dwFileVersionLS); } }
        public int FilePrivatePart { get { return LOWORD(_fixedVersionInfo.dwFileVersionLS); } }

        public int ProductMajorPart { get { return HIWORD(_fixedVersionInfo.dwProductVersionMS); } }
        public int ProductMinorPart { get { return LOWORD(_fixedVersionInfo.dwProductVersionMS); } }
        public int ProductBuildPart { get { return HIWORD(_fixedVersionInfo.dwProductVersionLS); } }
        public int ProductPrivatePart { get { return LOWORD(_fixedVersionInfo.dwProductVersionLS); } }

        #endregion

        private FileVersionInfo(string fileName)
        {
            // Only the bare file name is kept; the full path is still used for the API calls.
            this._fileName = System.IO.Path.GetFileName(fileName);

            int handle = 0;
            // The size call fills handle, which is then passed back to GetFileVersionInfo.
            int fileVersionInfoSize = PInvoke.GetFileVersionInfoSize(fileName, ref handle);

            // A size of zero means there is no version resource or the call failed; the struct
            // stays all zeros.
            if (fileVersionInfoSize <= 0)
            {
                return;
            }
            IntPtr memPtr = IntPtr.Zero;
            try
            {
                memPtr = Marshal.AllocHGlobal(fileVersionInfoSize);

                if (!PInvoke.GetFileVersionInfo(
                    fileName,
                    handle,
                    fileVersionInfoSize,
                    memPtr))
                {
                    // The exception thrown here is caught below and only logged, so it never
                    // reaches callers.
                    throw new PInvokeException("Error retrieving FileVersionInformation", Marshal.GetLastWin32Error());
                }

                this._fixedVersionInfo = GetFixedFileInfo(memPtr);
            }
            catch (Exception ex)
            {
                LogManager.Log(LogLevel.ERROR, LOGGER_NAME, "Error occured in FileVersionInfo constructor, see exception", ex);
            }
            finally
            {
                // Freed in finally so that the buffer is released on success, on failure and on
                // exceptions.
                if (memPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(memPtr);
                    memPtr = IntPtr.Zero;
                }
            }

        }

        private static PInvoke.FIXEDFILEINFO GetFixedFileInfo(IntPtr memPtr)
        {
            int length = 0;
            IntPtr bufferPtr = IntPtr.Zero;

            // The root path "\" requests the fixed-size info block. bufferPtr then points inside
            // memPtr's buffer, so the struct must be copied out before that buffer is freed.
            if (PInvoke.VerQueryValue(memPtr, @"\", ref bufferPtr, ref length))
            {
                // parse the "fixed file info" struct
                return (PInvoke.FIXEDFILEINFO)Marshal.PtrToStructure(
                    bufferPtr,
                    typeof(PInvoke.FIXEDFILEINFO));
            }
            else
            {
                return new PInvoke.FIXEDFILEINFO();
            }
        }

        public static Int32 HIWORD(int n)
        {
            // Masking after the shift drops sign extension: -1 (0xFFFFFFFF) yields 0xFFFF, not -1.
            return (n >> 16) & 0xffff;
        }

        /// Return the low word.
        public static Int32 LOWORD(int n)
        {
            return n & 0xffff;
        }

        public static FileVersionInfo GetVersionInfo(string fileName)
        {
            // Only a missing file throws; every other failure yields zero version parts instead.
            if (!File.Exists(fileName))
                throw new FileNotFoundException("The specified file was not found");

            return new FileVersionInfo(fileName);
        }


    }
}
