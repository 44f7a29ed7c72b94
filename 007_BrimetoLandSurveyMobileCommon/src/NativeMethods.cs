/*
 * Windows CE calls are answered with managed code: each created object gets a made-up handle from
 * AddHandle and is kept in s_handles until CloseHandle removes and disposes it. The wait, release,
 * map, process and window calls look their object up by that handle. Calls must come in the native
 * order: a Create call before any wait or release on its handle, and MapViewOfFile before
 * UnmapViewOfFile with the returned address. A process snapshot is taken once and then drained by
 * Process32First and Process32Next until they return IntPtr.Zero. The device, RAS and TAPI calls
 * keep no state and answer with fixed failure or empty results.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// The Windows CE calls this library makes, done on this machine with .NET. Named mutexes,
    /// events, semaphores and file mappings are shared between processes through files in the
    /// temp folder (locks held on them, a count kept in them, the file mapped into memory).
    /// Windows are this process's forms. Processes come from the system's process list. RAS, TAPI,
    /// the Bluetooth driver and device registration drive hardware this machine lacks: they answer
    /// as absent (no phone book entries, no connections, no line device, no driver).
    /// </summary>
    public static class NativeMethods
    {
        /// <summary>
        /// WaitForSingleObject returns one of these two values.
        /// </summary>
        public const int WAIT_OBJECT_0 = 0;
        public const int WAIT_TIMEOUT = 0x102;
        /// <summary>
        /// CreateEvent sets this as the last error when the name is already taken.
        /// </summary>
        public const int ERROR_ALREADY_EXISTS = 183;
        public const uint IOCTL_SERVICE_START = 0x41000004;
        /// <summary>
        /// RasGetEntryProperties returns this, so every entry lookup fails as not found.
        /// </summary>
        private const uint ERROR_CANNOT_FIND_PHONEBOOK_ENTRY = 623;
        /// <summary>
        /// RasHangUp returns this; it is nonzero, so a caller that tests for 0 sees the hang-up
        /// fail.
        /// </summary>
        private const uint ERROR_NO_CONNECTION = 668;

        /// <summary>
        /// EnumWindows calls this once per form, passing the form handle as an int; returning 0
        /// stops the enumeration.
        /// </summary>
        public delegate int CallBackPtr(int hwnd, ref int lParam);

        public enum FolderID
        {
            CSIDL_PROGRAM_FILES = 0x26
        }

        [Flags]
        public enum SnapshotFlags : uint
        {
            Process = 0x00000002
        }

        /// <summary>
        /// The line calls here always return LINEERR_NODEVICE. The unchecked cast is needed because
        /// 0x80000035 is above int.MaxValue and becomes a negative int.
        /// </summary>
        public enum LineErrReturn
        {
            LINE_OK = 0,
            LINEERR_NODEVICE = unchecked((int)0x80000035)
        }

        public enum PRIV
        {
            LINEINITIALIZEEXOPTION_USEEVENT = 0x00000003,
            LINECALLPRIVILEGE_OWNER = 0x00000004,
            LINEMEDIAMODE_DATAMODEM = 0x00000010,
            LINEEQUIPSTATE_MINIMUM = 0x00000001,
            LINEEQUIPSTATE_FULL = 0x00000005
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct LINEINITIALIZEEXPARAMS
        {
            public int dwTotalSize;
            public int dwNeededSize;
            public int dwUsedSize;
            public int dwOptions;
            public IntPtr hEvent;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct LINEEXTENSIONID
        {
            public int dwExtensionID0;
            public int dwExtensionID1;
            public int dwExtensionID2;
            public int dwExtensionID3;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct RASENTRY
        {
            public uint dwSize;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 129)]
            public string szLocalPhoneNumber;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public string szDeviceName;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct RASCONN
        {
            public int dwSize;
            public IntPtr hrasconn;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 21)]
            public string szEntryName;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct PORTEMUPORTPARAMS
        {
            public int channel;
            public uint uiportflags;
            public ulong device;
        }

        /// <summary>
        /// Only th32ProcessID, cntThreads and szExeFile are filled from the process list; dwSize
        /// keeps the caller's value and th32MemoryBase stays 0.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct PROCESSENTRY32
        {
            public uint dwSize;
            public uint th32ProcessID;
            public uint cntThreads;
            public uint th32MemoryBase;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string szExeFile;
        }

        #region Handles of named objects

        /// <summary>
        /// Owned counts how many times this handle holds the lock on byte 0 of File; the lock is
        /// dropped only when the count returns to 0.
        /// </summary>
        private class NamedLock
        {
            public FileStream File;
            public int Owned;
        }

        /// <summary>
        /// Path is the file holding the count; Handle is the event whose OS handle serves as this
        /// object's key.
        /// </summary>
        private class NamedCounter
        {
            public string Path;
            public ManualResetEvent Handle;
        }

        /// <summary>
        /// Size is kept so MapViewOfFile can map "the rest" when it is asked for 0 bytes.
        /// </summary>
        private class Mapping
        {
            public MemoryMappedFile File;
            public long Size;
        }

        /// <summary>
        /// Maps each handle to a NamedLock, NamedCounter, Mapping or process-snapshot queue;
        /// s_views maps each mapped base address to its accessor.
        /// </summary>
        private static readonly Dictionary<IntPtr, object> s_handles = new Dictionary<IntPtr, object>();
        private static readonly Dictionary<IntPtr, MemoryMappedViewAccessor> s_views = new Dictionary<IntPtr, MemoryMappedViewAccessor>();
        /// <summary>
        /// Handles start at 0x1001 and rise by one, so AddHandle never gives IntPtr.Zero or -1, the
        /// values that mean failure here.
        /// </summary>
        private static int s_lastHandle = 0x1000;

        private static string NamedObjectPath(string name, string kind)
        {
            // Invalid file-name characters become '_', and the kind is the file extension, so a
            // mutex and an event with the same name use different files, e.g. "a/b" as a mutex
            // gives "a_b.mutex" in the temp folder.
            foreach (char c in System.IO.Path.GetInvalidFileNameChars())
                name = name.Replace(c, '_');
            return System.IO.Path.Combine(System.IO.Path.GetTempPath(), name + "." + kind);
        }

        private static IntPtr AddHandle(object value)
        {
            lock (s_handles)
            {
                // Interlocked plus the dictionary lock make handles unique across threads.
                IntPtr handle = new IntPtr(Interlocked.Increment(ref s_lastHandle));
                s_handles.Add(handle, value);
                return handle;
            }
        }

        private static object GetHandle(IntPtr handle)
        {
            object value;
            lock (s_handles)
                return s_handles.TryGetValue(handle, out value) ? value : null;
        }

        private static void SetLastError(int error)
        {
            // Marshal's non-public SetLastWin32Error is called through reflection, so a caller
            // reading the last Win32 error afterwards gets the code set here.
            typeof(Marshal).GetMethod("SetLastWin32Error", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { error });
        }

        private static bool TryLock(FileStream file)
        {
            try
            {
                // A one-byte lock on byte 0 serves as the ownership mark; a lock already held
                // elsewhere makes Lock throw IOException, which is answered as false.
                file.Lock(0, 1);
                return true;
            }
            catch (IOException)
            {
                return false;
            }
        }

        public static bool CloseHandle(IntPtr hObject)
        {
            object value;
            lock (s_handles)
            {
                // An unknown handle, or one already closed, gives false. The entry is removed
                // under the lock and disposed outside it.
                if (!s_handles.TryGetValue(hObject, out value))
                    return false;
                s_handles.Remove(hObject);
            }
            NamedLock named = value as NamedLock;
            // Closing the file also drops any lock the handle still held, so an owned mutex or
            // event name becomes free.
            if (named != null)
                named.File.Close();
            Mapping mapping = value as Mapping;
            if (mapping != null)
                mapping.File.Dispose();
            return true;
        }

        /// <summary>
        /// A mutex shared between processes: a lock on its file, held by the owner.
        /// </summary>
        public static IntPtr CreateMutex(int lpMutexAttributes, bool bInitialOwner, string lpName)
        {
            NamedLock mutex = new NamedLock();
            // FileShare.ReadWrite lets every process open the same file; ownership is decided only
            // by the byte lock.
            mutex.File = new FileStream(NamedObjectPath(lpName, "mutex"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            // Without bInitialOwner, or when another holder has the lock, Owned stays 0 and a
            // later WaitForSingleObject must take it.
            if (bInitialOwner && TryLock(mutex.File))
                mutex.Owned = 1;
            return AddHandle(mutex);
        }

        public static bool ReleaseMutex(IntPtr hMutex)
        {
            NamedLock mutex = GetHandle(hMutex) as NamedLock;
            if (mutex == null || mutex.Owned == 0)
                return false;
            // Example: created owned (1), waited on again (2), released (1, still locked),
            // released (0, unlocked); a further release returns false.
            if (--mutex.Owned == 0)
                mutex.File.Unlock(0, 1);
            return true;
        }

        /// <summary>
        /// A named event: the first process to create it holds the lock on its file; a later
        /// creation, in any process, gets ERROR_ALREADY_EXISTS.
        /// </summary>
        public static IntPtr CreateEvent(IntPtr lpEventAttributes, bool bManualReset, bool bInitialState, string lpName)
        {
            NamedLock ev = new NamedLock();
            ev.File = new FileStream(NamedObjectPath(lpName, "event"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            bool exists;
            // This process's own handles are checked first, because a lock taken on another
            // FileStream here may not exclude this one. Mutex files end in ".mutex", so only
            // events can match.
            lock (s_handles)
            {
                exists = false;
                foreach (object value in s_handles.Values)
                {
                    NamedLock other = value as NamedLock;
                    if (other != null && other.Owned > 0 && other.File.Name == ev.File.Name)
                        exists = true;
                }
            }
            // The name stays taken for as long as the owning handle is open; CloseHandle releases
            // it.
            if (!exists && TryLock(ev.File))
                ev.Owned = 1;
            else
                exists = true;
            // A handle is returned even when the name exists, as with the native call; only the
            // last error tells the cases apart.
            IntPtr handle = AddHandle(ev);
            SetLastError(exists ? ERROR_ALREADY_EXISTS : 0);
            return handle;
        }

        /// <summary>
        /// A semaphore shared between processes: its count is kept in its file, changed under the
        /// file's lock. The handle is a real wait handle, as the caller makes a WaitHandle of it.
        /// </summary>
        public static IntPtr CreateSemaphore(int lpSemaphoreAttributes, int lInitialCount, int lMaximumCount, string lpName)
        {
            NamedCounter semaphore = new NamedCounter();
            semaphore.Path = NamedObjectPath(lpName, "semaphore");
            // The initial count is written only when the file is empty. Example: the first creator
            // with 1 writes "1"; after one wait the file holds "0", and a later creator with 1
            // keeps 0.
            UpdateCount(semaphore.Path, delegate (int count, bool created) { return created ? lInitialCount : count; });
            // The event is never set here; WaitForSingleObject takes counts from the file, not
            // from this handle. DangerousAddRef keeps the raw handle from being released while it
            // serves as a key.
            semaphore.Handle = new ManualResetEvent(false);
            bool added = false;
            semaphore.Handle.SafeWaitHandle.DangerousAddRef(ref added);
            IntPtr handle = semaphore.Handle.SafeWaitHandle.DangerousGetHandle();
            // The indexer, not Add, stores the entry because the key is an OS handle value, not
            // one from AddHandle.
            lock (s_handles)
                s_handles[handle] = semaphore;
            return handle;
        }

        public static bool ReleaseSemaphore(IntPtr hSemaphore, int lReleaseCount, out int lpPreviousCount)
        {
            int previous = 0;
            NamedCounter semaphore = GetHandle(hSemaphore) as NamedCounter;
            if (semaphore != null)
                UpdateCount(semaphore.Path, delegate (int count, bool created) { previous = count; return count + lReleaseCount; });
            lpPreviousCount = previous;
            return semaphore != null;
        }

        // File locks do not keep out other threads of this process, so they are kept out here.
        private static readonly object s_countLock = new object();

        private static int UpdateCount(string path, Func<int, bool, int> update)
        {
            // The monitor keeps out other threads here; the file lock, retried every millisecond,
            // keeps out other processes.
            lock (s_countLock)
            using (FileStream file = new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))
            {
                while (!TryLock(file))
                    Thread.Sleep(1);
                try
                {
                    byte[] bytes = new byte[32];
                    int read = file.Read(bytes, 0, bytes.Length);
                    string text = Encoding.ASCII.GetString(bytes, 0, read).Trim();
                    // The file holds the count as ASCII decimal in up to 32 bytes; an empty file
                    // reads as 0 with created true.
                    int count = update(text.Length == 0 ? 0 : int.Parse(text), text.Length == 0);
                    byte[] written = Encoding.ASCII.GetBytes(count.ToString());
                    // SetLength(0) also moves the position back to 0, so the new count replaces
                    // the old text instead of being appended.
                    file.SetLength(0);
                    file.Write(written, 0, written.Length);
                    file.Flush();
                    return count;
                }
                finally
                {
                    file.Unlock(0, 1);
                }
            }
        }

        /// <summary>
        /// Takes a mutex (waiting up to the timeout for another process to let it go) or one count
        /// of a semaphore.
        /// </summary>
        public static int WaitForSingleObject(IntPtr hHandle, int dwMilliseconds)
        {
            object value = GetHandle(hHandle);
            // A negative timeout, as in an infinite wait of -1, is read as int.MaxValue
            // milliseconds, about 24.8 days.
            DateTime end = DateTime.Now.AddMilliseconds(dwMilliseconds < 0 ? int.MaxValue : dwMilliseconds);
            while (true)
            {
                NamedLock mutex = value as NamedLock;
                // A mutex this handle already owns is taken again at once, which makes it
                // recursive; otherwise it must win the file lock.
                if (mutex != null && (mutex.Owned > 0 || TryLock(mutex.File)))
                {
                    mutex.Owned++;
                    return WAIT_OBJECT_0;
                }
                NamedCounter semaphore = value as NamedCounter;
                if (semaphore != null)
                {
                    bool taken = false;
                    // One count is taken only when the count is above 0; at 0 the file is left
                    // unchanged and the loop tries again.
                    UpdateCount(semaphore.Path, delegate (int count, bool created) { taken = count > 0; return taken ? count - 1 : count; });
                    if (taken)
                        return WAIT_OBJECT_0;
                }
                // A timeout of 0 still gets one try before WAIT_TIMEOUT. An unknown handle matches
                // neither kind and always ends in WAIT_TIMEOUT.
                if (DateTime.Now >= end)
                    return WAIT_TIMEOUT;
                // Polls every 1 to 10 ms: a 5 ms timeout sleeps 5, a 100 ms one sleeps 10, and -1
                // sleeps 1.
                Thread.Sleep(Math.Min(10, Math.Max(1, dwMilliseconds)));
            }
        }

        /// <summary>
        /// A named memory area shared between processes: a file in the temp folder mapped into
        /// memory. A size of 0 opens an existing area with its size.
        /// </summary>
        public static IntPtr CreateFileMapping(IntPtr hFile, IntPtr lpAttributes, int flProtect, int dwMaximumSizeHigh, int dwMaximumSizeLow, string lpName)
        {
            string path = NamedObjectPath(lpName, "map");
            // The cast to uint keeps a negative low part from spreading its sign: high 0 with low
            // -1 gives 4294967295, not -1.
            long size = ((long)dwMaximumSizeHigh << 32) | (uint)dwMaximumSizeLow;
            if (size == 0)
            {
                if (!File.Exists(path))
                {
                    // Opening a missing area fails with IntPtr.Zero and last error 2.
                    SetLastError(2);
                    return IntPtr.Zero;
                }
                size = new FileInfo(path).Length;
            }
            else if (!File.Exists(path) || new FileInfo(path).Length < size)
            {
                // The file is only ever grown to the requested size, never shrunk.
                using (FileStream file = new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))
                    file.SetLength(size);
            }
            Mapping mapping = new Mapping();
            mapping.Size = size;
            // The mapping itself has no name; processes share the area through the file.
            mapping.File = MemoryMappedFile.CreateFromFile(path, FileMode.Open, null, size, MemoryMappedFileAccess.ReadWrite);
            return AddHandle(mapping);
        }

        public static unsafe IntPtr MapViewOfFile(IntPtr hFileMappingObject, int dwDesiredAccess, int dwFileOffsetHigh, int dwFileOffsetLow, int dwNumberOfBytesToMap)
        {
            Mapping mapping = GetHandle(hFileMappingObject) as Mapping;
            if (mapping == null)
                return IntPtr.Zero;
            long offset = ((long)dwFileOffsetHigh << 32) | (uint)dwFileOffsetLow;
            // A byte count of 0 maps from the offset to the end of the mapping.
            MemoryMappedViewAccessor view = mapping.File.CreateViewAccessor(offset, dwNumberOfBytesToMap == 0 ? mapping.Size - offset : dwNumberOfBytesToMap);
            byte* pointer = null;
            // AcquirePointer pins the view so its address stays valid until UnmapViewOfFile
            // releases it; the address is the key in s_views.
            view.SafeMemoryMappedViewHandle.AcquirePointer(ref pointer);
            IntPtr address = new IntPtr(pointer);
            lock (s_views)
                s_views[address] = view;
            return address;
        }

        public static bool UnmapViewOfFile(IntPtr lpBaseAddress)
        {
            MemoryMappedViewAccessor view;
            lock (s_views)
            {
                if (!s_views.TryGetValue(lpBaseAddress, out view))
                    return false;
                s_views.Remove(lpBaseAddress);
            }
            // ReleasePointer balances AcquirePointer from MapViewOfFile before the view is
            // disposed.
            view.SafeMemoryMappedViewHandle.ReleasePointer();
            view.Dispose();
            return true;
        }

        #endregion

        #region Processes

        /// <summary>
        /// A list of the running processes; each entry's exe name is the program the process runs
        /// (for a Mono program, its .exe).
        /// </summary>
        public static IntPtr CreateToolhelp32Snapshot(SnapshotFlags dwFlags, uint th32ProcessID)
        {
            List<PROCESSENTRY32> entries = new List<PROCESSENTRY32>();
            // The list is read once here, so later process starts and exits do not appear in this
            // snapshot.
            foreach (Process process in Process.GetProcesses())
            {
                PROCESSENTRY32 entry = new PROCESSENTRY32();
                entry.th32ProcessID = (uint)process.Id;
                entry.szExeFile = ExeFileName(process);
                try
                {
                    // Reading threads can throw for processes this one may not inspect; cntThreads
                    // then stays 0.
                    entry.cntThreads = (uint)process.Threads.Count;
                }
                catch (Exception)
                {
                }
                entries.Add(entry);
            }
            return AddHandle(new Queue<PROCESSENTRY32>(entries));
        }

        private static string ExeFileName(Process process)
        {
            // On Linux, cmdline lists the arguments separated by NUL characters. Example:
            // "mono\0/opt/app/Foo.exe\0" gives "Foo.exe".
            string cmdline = "/proc/" + process.Id + "/cmdline";
            if (File.Exists(cmdline))
            {
                try
                {
                    foreach (string arg in File.ReadAllText(cmdline).Split('\0'))
                        if (arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                            return System.IO.Path.GetFileName(arg);
                }
                catch (IOException)
                {
                }
            }
            // Where there is no cmdline or no .exe argument, a name such as "bash" becomes
            // "bash.exe".
            return process.ProcessName + ".exe";
        }

        public static IntPtr Process32First(IntPtr hSnapshot, ref PROCESSENTRY32 lppe)
        {
            // First dequeues just as Next does, so it does not rewind the snapshot.
            return Process32Next(hSnapshot, ref lppe);
        }

        public static IntPtr Process32Next(IntPtr hSnapshot, ref PROCESSENTRY32 lppe)
        {
            Queue<PROCESSENTRY32> entries = GetHandle(hSnapshot) as Queue<PROCESSENTRY32>;
            if (entries == null || entries.Count == 0)
                return IntPtr.Zero;
            // The caller's dwSize is put back because the stored entries have 0 there. New
            // IntPtr(1) stands for true, IntPtr.Zero for no more entries.
            uint size = lppe.dwSize;
            lppe = entries.Dequeue();
            lppe.dwSize = size;
            return new IntPtr(1);
        }

        public static bool CloseToolhelp32Snapshot(IntPtr hSnapshot)
        {
            return CloseHandle(hSnapshot);
        }

        #endregion

        #region Windows and keys

        private static Form FindForm(IntPtr hWnd)
        {
            // Only handles of this process's forms resolve; other controls and foreign handles
            // give null.
            return Control.FromHandle(hWnd) as Form;
        }

        /// <summary>
        /// Enumerates this process's top-level windows.
        /// </summary>
        public static bool EnumWindows(CallBackPtr callback, ref int lParam)
        {
            // The forms are copied first, so a callback that opens or closes forms does not change
            // the collection being walked.
            List<Form> forms = new List<Form>();
            foreach (Form form in Application.OpenForms)
                forms.Add(form);
            foreach (Form form in forms)
                if (callback(form.Handle.ToInt32(), ref lParam) == 0)
                    break;
            return true;
        }

        public static int GetClassName(int hWnd, StringBuilder lpClassName, int nMaxCount)
        {
            Form form = FindForm(new IntPtr(hWnd));
            if (form == null)
                return 0;
            string name = form.GetType().Name;
            // The name is appended to the builder's existing text and cut to nMaxCount - 1
            // characters, leaving room as for a terminating null. Example: "MainForm" with 5 gives
            // "Main", and 4 is returned for an empty builder.
            lpClassName.Append(name.Length < nMaxCount ? name : name.Substring(0, nMaxCount - 1));
            return lpClassName.Length;
        }

        /// <summary>
        /// The forms keep no extra window bytes: every value reads 0.
        /// </summary>
        public static int GetWindowLong(int hWnd, int nIndex)
        {
            return 0;
        }

        /// <summary>
        /// The forms here take no private messages: nothing is done and 0 is answered.
        /// </summary>
        public static int SendMessage(IntPtr hWnd, int msg, int wParam, int lParam)
        {
            return 0;
        }

        /// <summary>
        /// A window of this process with the title given (the class is its form type).
        /// </summary>
        public static IntPtr FindWindow(string lpClassName, string lpWindowName)
        {
            foreach (Form form in Application.OpenForms)
                if ((lpClassName == null || form.GetType().Name == lpClassName) && (lpWindowName == null || form.Text == lpWindowName))
                    return form.Handle;
            return IntPtr.Zero;
        }

        public static bool ShowWindow(int hWnd, int nCmdShow)
        {
            return ShowWindow(new IntPtr(hWnd), nCmdShow);
        }

        /// <summary>
        /// SW_HIDE (0) hides, SW_SHOWMAXIMIZED (3) maximizes, SW_RESTORE (9) restores; others
        /// show the window.
        /// </summary>
        public static bool ShowWindow(IntPtr hWnd, int nCmdShow)
        {
            Form form = FindForm(hWnd);
            if (form == null)
                return false;
            // The result is whether the form was visible before the call, not whether the call
            // succeeded.
            bool wasVisible = form.Visible;
            if (nCmdShow == 0)
                form.Hide();
            else
            {
                // The window state is set before Show, so the form appears already maximized or
                // restored.
                if (nCmdShow == 3)
                    form.WindowState = FormWindowState.Maximized;
                else if (nCmdShow == 9)
                    form.WindowState = FormWindowState.Normal;
                form.Show();
            }
            return wasVisible;
        }

        public static bool SetForegroundWindow(IntPtr hWnd)
        {
            Form form = FindForm(hWnd);
            if (form == null)
                return false;
            form.Activate();
            return true;
        }

        /// <summary>
        /// Presses and releases a key for the active window.
        /// </summary>
        public static void SendKey(Keys key)
        {
            // The key's name is upper-cased inside braces, e.g. Keys.Enter becomes "{ENTER}";
            // SendWait returns only after the keys are processed.
            SendKeys.SendWait("{" + key.ToString().ToUpper() + "}");
        }

        public static string SHGetSpecialFolderPath(FolderID folder)
        {
            // Every FolderID gives Program Files; CSIDL_PROGRAM_FILES is the only value the enum
            // defines.
            return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
        }

        #endregion

        #region Devices this machine lacks

        /// <summary>
        /// Opens a device driver ("BTD0:"): there is none here, so the open fails.
        /// </summary>
        public static IntPtr CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode, IntPtr lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, IntPtr hTemplateFile)
        {
            SetLastError(2);
            // IntPtr -1 is the invalid-handle value; the last error is set to 2.
            return new IntPtr(-1);
        }

        public static bool DeviceIoControl(IntPtr hDevice, int dwIoControlCode, byte[] lpInBuffer, int nInBufferSize, byte[] lpOutBuffer, int nOutBufferSize, ref int lpBytesReturned, IntPtr lpOverlapped)
        {
            lpBytesReturned = 0;
            // No bytes come back and the call reports failure.
            return false;
        }

        /// <summary>
        /// No Bluetooth hardware: status 0 (not present).
        /// </summary>
        public static int BthGetHardwareStatus(ref int pistatus)
        {
            pistatus = 0;
            return 0;
        }

        /// <summary>
        /// Registers a device driver (the Bluetooth serial port): no driver here, so it fails.
        /// </summary>
        public static IntPtr RegisterDevice(string lpszType, int dwIndex, string lpszLib, PORTEMUPORTPARAMS dwInfo)
        {
            // IntPtr.Zero is the failure result, so no Bluetooth serial port is ever registered.
            return IntPtr.Zero;
        }

        public static bool DeregisterDevice(IntPtr hDevice)
        {
            return false;
        }

        public static uint RasGetEntryProperties(string lpszPhonebook, string lpszEntry, ref RASENTRY lpRasEntry, ref uint lpdwEntryInfoSize, byte[] lpbDeviceInfo, ref uint lpdwDeviceInfoSize)
        {
            // The entry structure and device buffer are left as the caller passed them.
            return ERROR_CANNOT_FIND_PHONEBOOK_ENTRY;
        }

        public static uint RasEnumConnections(RASCONN[] lprasconn, ref int lpcb, out int lpcConnections)
        {
            // Returning 0 with no connections is success with an empty list, so a caller that
            // walks the list finds nothing to hang up.
            lpcConnections = 0;
            return 0;
        }

        public static uint RasHangUp(IntPtr hRasConn)
        {
            return ERROR_NO_CONNECTION;
        }

        public static LineErrReturn lineInitializeEx(out IntPtr lphLineApp, IntPtr hInstance, IntPtr lpfnCallback, string lpszFriendlyAppName, out uint lpdwNumDevs, ref uint lpdwAPIVersion, ref LINEINITIALIZEEXPARAMS lpLineInitializeExParams)
        {
            // The outputs are zeroed so the caller has no app handle and sees zero line devices
            // alongside the error.
            lphLineApp = IntPtr.Zero;
            lpdwNumDevs = 0;
            return LineErrReturn.LINEERR_NODEVICE;
        }

        public static int lineNegotiateAPIVersion(IntPtr hLineApp, int dwDeviceID, int dwAPILowVersion, int dwAPIHighVersion, out int lpdwAPIVersion, out LINEEXTENSIONID lpExtensionID)
        {
            lpdwAPIVersion = 0;
            lpExtensionID = new LINEEXTENSIONID();
            return (int)LineErrReturn.LINEERR_NODEVICE;
        }

        public static int lineOpen(IntPtr hLineApp, int dwDeviceID, out IntPtr lphLine, int dwAPIVersion, int dwExtVersion, int dwCallbackInstance, uint dwPrivileges, uint dwMediaModes, IntPtr lpCallParams)
        {
            lphLine = IntPtr.Zero;
            return (int)LineErrReturn.LINEERR_NODEVICE;
        }

        public static int lineSetEquipmentState(IntPtr hLine, PRIV dwState)
        {
            return (int)LineErrReturn.LINEERR_NODEVICE;
        }

        public static int lineRegister(IntPtr hLine, int dwRegisterMode, string lpszOperator, int dwOperatorFormat)
        {
            return (int)LineErrReturn.LINEERR_NODEVICE;
        }

        public static int lineClose(IntPtr hLine)
        {
            return (int)LineErrReturn.LINEERR_NODEVICE;
        }

        public static int lineShutdown(IntPtr hLineApp)
        {
            return (int)LineErrReturn.LINEERR_NODEVICE;
        }

        #endregion
    }
}
