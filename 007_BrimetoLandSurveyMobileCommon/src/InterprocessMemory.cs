using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.IO;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// A stream class that uses shared memory, for interprocess communications.
    /// </summary>
    /// <remarks>
    /// Writes byte arrays or strings to a region of shared memory, using a simple
    /// protocol where a 4 byte dword has the length of the stream,
    /// followed by the stream data.  Clients open the
    /// memory region by name.
    /// </remarks>
    public class InterprocessMemory : IDisposable
    {
        [FlagsAttribute]
        private enum MapProtection : int
        {
            PageNone = 0x00000000,
            PageReadOnly = 0x00000002,
            PageReadWrite = 0x00000004,
            PageWriteCopy = 0x00000008,
            SecImage = 0x01000000,
            SecReserve = 0x04000000,
            SecCommit = 0x08000000,
            SecNoCache = 0x10000000,
        }

        [FlagsAttribute]
        private enum MapViewAccess : int
        {
            SECTION_QUERY = 0x0001,
            SECTION_MAP_WRITE = 0x0002,
            SECTION_MAP_READ = 0x0004,
            SECTION_MAP_EXECUTE = 0x0008,
            SECTION_EXTEND_SIZE = 0x0010,
        }

        private static readonly IntPtr NULL_HANDLE = IntPtr.Zero;
        private static readonly IntPtr INVALID_HANDLE_VALUE = new IntPtr(-1);
        IntPtr mapHandle = IntPtr.Zero;
        IntPtr baseAddress = IntPtr.Zero;

        int maxBytes = 0;
        bool canWrite = false;

        /// <summary>
        /// Constructs a memory mapped stream as read only, using a memory name.
        /// </summary>
        /// <param name="name">name of memory mapped file to read.</param>
        /// <remarks>Size of stream is determined without needing a size to be specified
        /// by reading the first 4 bytes in the stream.</remarks>
        public InterprocessMemory(string name)
        {            
            maxBytes = 0;            

            mapHandle = NativeMethods.CreateFileMapping(
                INVALID_HANDLE_VALUE,
                IntPtr.Zero,
                (int)MapProtection.PageReadOnly,
                0,
                0,
                name
                );
            if (mapHandle == NULL_HANDLE)
            {
                throw new IOException("CreateFileMapping failed: " + Marshal.GetLastWin32Error());
            }

            baseAddress = NativeMethods.MapViewOfFile(
                mapHandle,
                (int)(MapViewAccess.SECTION_QUERY | MapViewAccess.SECTION_MAP_READ),
                0,
                0,
                0
                );
            if (baseAddress == IntPtr.Zero)
            {
                throw new IOException("MapViewOfFile failed: " + Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Constructs a read/write memory mapped stream, with a memory name and a maximum size
        /// </summary>
        /// <param name="name">name of memory mapped file to read or create.</param>
        /// <param name="maxSize">if stream doesn't exist, create mapping with this max size.</param>
        /// <exception cref="IOException">if IO errors occurred while creating mapping.</exception>
        public InterprocessMemory(string name, int maxSize)
        {            
            maxBytes = maxSize;            

            mapHandle = NativeMethods.CreateFileMapping(
                INVALID_HANDLE_VALUE,
                IntPtr.Zero,
                (int)MapProtection.PageReadWrite,
                0,
                maxSize + 4,
                name
                );
            if (mapHandle == NULL_HANDLE)
            {
                throw new IOException("CreateFileMapping failed: " + Marshal.GetLastWin32Error());
            }

            baseAddress = NativeMethods.MapViewOfFile(
                mapHandle,
                (int)MapViewAccess.SECTION_MAP_WRITE,
                0,
                0,
                0
                );
            if (baseAddress == IntPtr.Zero)
            {
                throw new IOException("MapViewOfFile failed: " + Marshal.GetLastWin32Error());
            }
            canWrite = true;
        }

        /// <summary>
        /// Gets is the memory mapped file open.
        /// </summary>
        public bool IsOpen
        {
            get
            {
                return (mapHandle != NULL_HANDLE
                    && mapHandle != INVALID_HANDLE_VALUE
                    && baseAddress != IntPtr.Zero);
            }
        }

        /// <summary>
        /// Gets if the stream can write to the file.
        /// </summary>
        public bool CanWrite
        {
            get
            {
                return canWrite;
            }
        }

        /// <summary>
        /// Reads the stream of bytes with length to a string.
        /// </summary>
        /// <returns>string from array of bytes</returns>
        public string ReadString()
        {
            byte[] bytes = Read();
            return Encoding.UTF8.GetString(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Reads the stream of bytes with length to array of bytes.
        /// </summary>
        /// <returns>array of bytes, sized by the stored length</returns>
        public byte[] Read()
        {
            if (!IsOpen)
                throw new ObjectDisposedException("Stream is closed");

            int[] data = new int[1];
            Marshal.Copy(baseAddress, data, 0, 1);
            byte[] bytes = new byte[data[0]];
            Marshal.Copy(new IntPtr(baseAddress.ToInt64() + 4), bytes, 0, data[0]);
            return bytes;
        }

        /// <summary>
        /// Writes a string in utf8 encoding, first writes a 4 byte  length,
        /// then copies the bytes.
        /// </summary>
        /// <param name="data">string to write</param>
        public void Write(string data)
        {
            byte[] utf8data = Encoding.UTF8.GetBytes(data);
            Write(utf8data);
        }

        /// <summary>
        /// Writes a byte array, first writes a 4 byte  length,
        /// then copies the byte array.
        /// </summary>
        /// <param name="buffer">array of bytes</param>
        public void Write(byte[] buffer)
        {
            if (!IsOpen)
                throw new ObjectDisposedException("Stream is closed");

            if (buffer.Length > maxBytes)
                throw new ArgumentOutOfRangeException("Write: size of data to be written exceeds maxSize as constructed");

            Marshal.Copy(new int[] { buffer.Length }, 0, baseAddress, 1);
            Marshal.Copy(buffer, 0, new IntPtr(baseAddress.ToInt64() + 4), buffer.Length);
        }

        /// <summary>
        /// Closes the memory mapped file.
        /// </summary>
        public void Close()
        {
            Dispose();
        }

        /// <summary>
        /// closes memory mapped file.
        /// </summary>
        public void Dispose()
        {
            if (baseAddress != IntPtr.Zero)
            {
                NativeMethods.UnmapViewOfFile(baseAddress);
                baseAddress = IntPtr.Zero;
            }

            if (mapHandle != IntPtr.Zero && mapHandle != INVALID_HANDLE_VALUE)
            {
                NativeMethods.CloseHandle(mapHandle);
                mapHandle = IntPtr.Zero;
            }
        }
    }
}
