using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Media;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace Norlanor
{
    /// <summary>
    /// The Windows CE calls the framework makes, done on this machine with .NET: a lock file for
    /// the named mutex, the entry assembly for the module path, /proc/meminfo for the memory
    /// status, SoundPlayer for sounds and the managed version reader for file versions.
    /// </summary>
    public class PInvoke
    {
        public const int SND_ASYNC = 0x0001;
        public const int SND_FILENAME = 0x00020000;
        private const int ERROR_ALREADY_EXISTS = 183;

        [Flags]
        public enum FormatMessageFlags
        {
            AllocateBuffer = 0x00000100,
            IgnoreInserts = 0x00000200,
            FromSystem = 0x00001000
        }

        [StructLayout(LayoutKind.Sequential)]
        public class MEMORYSTATUS
        {
            public uint dwLength = (uint)Marshal.SizeOf(typeof(MEMORYSTATUS));
            public uint dwMemoryLoad;
            public uint dwTotalPhys;
            public uint dwAvailPhys;
            public uint dwTotalPageFile;
            public uint dwAvailPageFile;
            public uint dwTotalVirtual;
            public uint dwAvailVirtual;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct FIXEDFILEINFO
        {
            public int dwSignature;
            public int dwStrucVersion;
            public int dwFileVersionMS;
            public int dwFileVersionLS;
            public int dwProductVersionMS;
            public int dwProductVersionLS;
            public int dwFileFlagsMask;
            public int dwFileFlags;
            public int dwFileOS;
            public int dwFileType;
            public int dwFileSubtype;
            public int dwFileDateMS;
            public int dwFileDateLS;
        }

        private static readonly Dictionary<string, FileStream> s_mutexes = new Dictionary<string, FileStream>();

        private static void SetLastError(int error)
        {
            typeof(Marshal).GetMethod("SetLastWin32Error", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { error });
        }

        /// <summary>
        /// A machine-wide named mutex: a lock on a file named after it in the temp folder, held
        /// until the process ends. When another process holds it, the handle is still returned and
        /// the last error is ERROR_ALREADY_EXISTS; 0 when the lock file cannot be opened.
        /// </summary>
        public static int CreateMutex(IntPtr lpMutexAttributes, bool bInitialOwner, string lpName)
        {
            lock (s_mutexes)
            {
                if (s_mutexes.ContainsKey(lpName))
                {
                    SetLastError(ERROR_ALREADY_EXISTS);
                    return s_mutexes.Count;
                }

                FileStream fs;
                try
                {
                    fs = new FileStream(Path.Combine(Path.GetTempPath(), lpName + ".mutex"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
                }
                catch (IOException)
                {
                    return 0;
                }

                try
                {
                    fs.Lock(0, 1);
                }
                catch (IOException)
                {
                    fs.Close();
                    SetLastError(ERROR_ALREADY_EXISTS);
                    return s_mutexes.Count + 1;
                }
                s_mutexes.Add(lpName, fs);
                SetLastError(0);
                return s_mutexes.Count;
            }
        }

        /// <summary>
        /// Only SPI_GETOEMINFO (0x102) is asked for: the machine's product name, where the system
        /// tells it.
        /// </summary>
        public static bool SystemParametersInfo(uint uiAction, uint uiParam, StringBuilder pvParam, uint fWinIni)
        {
            const string productFile = "/sys/class/dmi/id/product_name";
            if (uiAction != 0x102 || !File.Exists(productFile))
                return false;
            try
            {
                string name = File.ReadAllText(productFile).Trim();
                pvParam.Append(name.Length < uiParam ? name : name.Substring(0, (int)uiParam - 1));
                return true;
            }
            catch (IOException)
            {
                return false;
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }
        }

        /// <summary>
        /// The path of the program's executable (the entry assembly; in a host without one, the
        /// application domain's) as UTF-16; the length in characters, or 0 when it does not fit.
        /// </summary>
        public static int GetModuleFileNameW(IntPtr hModule, byte[] lpFilename, int nSize)
        {
            Assembly entry = Assembly.GetEntryAssembly();
            string path = entry != null ? entry.Location : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.FriendlyName);
            if (path.Length >= nSize)
                return 0;
            Encoding.Unicode.GetBytes(path, 0, path.Length, lpFilename, 0);
            return path.Length;
        }

        /// <summary>
        /// Physical memory from /proc/meminfo; like the Windows call, amounts over 4 GB read as
        /// the largest 32-bit value.
        /// </summary>
        public static void GlobalMemoryStatus(MEMORYSTATUS lpBuffer)
        {
            if (!File.Exists("/proc/meminfo"))
                return;
            foreach (string line in File.ReadAllLines("/proc/meminfo"))
            {
                string[] parts = line.Split(new char[] { ':', ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length < 2)
                    continue;
                uint bytes = (uint)Math.Min(uint.MaxValue, ulong.Parse(parts[1]) * 1024);
                if (parts[0] == "MemTotal")
                    lpBuffer.dwTotalPhys = bytes;
                else if (parts[0] == "MemAvailable")
                    lpBuffer.dwAvailPhys = bytes;
            }
            if (lpBuffer.dwTotalPhys > 0)
                lpBuffer.dwMemoryLoad = 100 - (uint)(100.0 * lpBuffer.dwAvailPhys / lpBuffer.dwTotalPhys);
        }

        /// <summary>
        /// Mono plays through ALSA, whose playback devices are /dev/snd/pcmC*D*p; with none, its
        /// player never ends and keeps a thread busy.
        /// </summary>
        private static readonly bool HasSoundOutput = Environment.OSVersion.Platform != PlatformID.Unix ||
            (Directory.Exists("/dev/snd") && Directory.GetFiles("/dev/snd", "pcmC*p").Length > 0);

        /// <summary>
        /// Plays a WAV file (SND_FILENAME); with SND_ASYNC it returns at once. False when the file
        /// cannot be played or the machine has no sound output.
        /// </summary>
        public static bool PlaySound(string pszSound, IntPtr hmod, int fdwSound)
        {
            if (!File.Exists(pszSound) || !HasSoundOutput)
                return false;
            try
            {
                SoundPlayer player = new SoundPlayer(pszSound);
                if ((fdwSound & SND_ASYNC) != 0)
                    player.Play();
                else
                    player.PlaySync();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The system's text for an error code, in a buffer the caller frees with FreeHGlobal.
        /// </summary>
        public static int FormatMessage(FormatMessageFlags dwFlags, int lpSource, int dwMessageId, int dwLanguageId, out IntPtr lpBuffer, int nSize, IntPtr[] Arguments)
        {
            string message = new Win32Exception(dwMessageId).Message;
            lpBuffer = Marshal.StringToHGlobalUni(message);
            return message.Length;
        }

        public static int GetFileVersionInfoSize(string lptstrFilename, ref int lpdwHandle)
        {
            lpdwHandle = 0;
            return File.Exists(lptstrFilename) ? Marshal.SizeOf(typeof(FIXEDFILEINFO)) : 0;
        }

        /// <summary>
        /// Fills the block with the file's fixed version information.
        /// </summary>
        public static bool GetFileVersionInfo(string lptstrFilename, int dwHandle, int dwLen, IntPtr lpData)
        {
            System.Diagnostics.FileVersionInfo fvi;
            try
            {
                fvi = System.Diagnostics.FileVersionInfo.GetVersionInfo(lptstrFilename);
            }
            catch (Exception)
            {
                return false;
            }
            FIXEDFILEINFO info = new FIXEDFILEINFO();
            info.dwSignature = unchecked((int)0xFEEF04BD);
            info.dwStrucVersion = 0x10000;
            info.dwFileVersionMS = (fvi.FileMajorPart << 16) | fvi.FileMinorPart;
            info.dwFileVersionLS = (fvi.FileBuildPart << 16) | fvi.FilePrivatePart;
            info.dwProductVersionMS = (fvi.ProductMajorPart << 16) | fvi.ProductMinorPart;
            info.dwProductVersionLS = (fvi.ProductBuildPart << 16) | fvi.ProductPrivatePart;
            Marshal.StructureToPtr(info, lpData, false);
            return true;
        }

        /// <summary>
        /// Only the root block ("\") is held: the fixed version information.
        /// </summary>
        public static bool VerQueryValue(IntPtr pBlock, string lpSubBlock, ref IntPtr lplpBuffer, ref int puLen)
        {
            if (lpSubBlock != @"\")
                return false;
            lplpBuffer = pBlock;
            puLen = Marshal.SizeOf(typeof(FIXEDFILEINFO));
            return true;
        }

        private static readonly Dictionary<string, int> s_windowLongs = new Dictionary<string, int>();

        /// <summary>
        /// Moves and sizes a window (unless SWP_NOMOVE 0x2 / SWP_NOSIZE 0x1) and puts it above all
        /// others for HWND_TOPMOST (-1), below for HWND_NOTOPMOST (-2).
        /// </summary>
        public static bool SetWindowPos(IntPtr hWnd, int hWndInsertAfter, int x, int y, int cx, int cy, int uFlags)
        {
            System.Windows.Forms.Control control = System.Windows.Forms.Control.FromHandle(hWnd);
            if (control == null)
                return false;
            if ((uFlags & 0x2) == 0)
                control.Location = new System.Drawing.Point(x, y);
            if ((uFlags & 0x1) == 0)
                control.Size = new System.Drawing.Size(cx, cy);
            System.Windows.Forms.Form form = control as System.Windows.Forms.Form;
            if (form != null && (hWndInsertAfter == -1 || hWndInsertAfter == -2))
                form.TopMost = hWndInsertAfter == -1;
            return true;
        }

        /// <summary>
        /// The window's long values (styles) as last set; there is no native window to apply
        /// them to.
        /// </summary>
        public static int GetWindowLong(IntPtr hWnd, int nIndex)
        {
            int value;
            lock (s_windowLongs)
                return s_windowLongs.TryGetValue(hWnd + ":" + nIndex, out value) ? value : 0;
        }

        /// <summary>
        /// Keeps the value; WS_EX_NOACTIVATE (0x08000000) in the extended style (GWL_EXSTYLE, -20)
        /// also tells the X11 window manager that the window takes no input focus.
        /// </summary>
        public static int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong)
        {
            int previous = GetWindowLong(hWnd, nIndex);
            lock (s_windowLongs)
                s_windowLongs[hWnd + ":" + nIndex] = dwNewLong;
            if (nIndex == -20 && (dwNewLong & 0x08000000) != 0)
                SetNoInputHint(hWnd);
            return previous;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct XWMHints
        {
            public IntPtr flags;
            public int input;
            public int initial_state;
            public IntPtr icon_pixmap;
            public IntPtr icon_window;
            public int icon_x;
            public int icon_y;
            public IntPtr icon_mask;
            public IntPtr window_group;
        }

        [DllImport("libX11")]
        private static extern int XSetWMHints(IntPtr display, IntPtr window, ref XWMHints hints);

        [DllImport("libX11")]
        private static extern IntPtr XInternAtom(IntPtr display, string name, bool onlyIfExists);

        [DllImport("libX11")]
        private static extern int XSetWMProtocols(IntPtr display, IntPtr window, IntPtr[] protocols, int count);

        /// <summary>
        /// On Mono's X11 driver: the top-level X window of the form gets the input hint off and
        /// only the WM_DELETE_WINDOW protocol, so the window manager neither focuses it when it is
        /// mapped nor when it is clicked. Elsewhere nothing is done.
        /// </summary>
        private static void SetNoInputHint(IntPtr hWnd)
        {
            Assembly winForms = typeof(System.Windows.Forms.Control).Assembly;
            Type x11 = winForms.GetType("System.Windows.Forms.XplatUIX11");
            Type hwndType = winForms.GetType("System.Windows.Forms.Hwnd");
            if (x11 == null || hwndType == null)
                return;
            FieldInfo displayField = x11.GetField("DisplayHandle", BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic);
            object hwnd = hwndType.GetMethod("ObjectFromHandle", BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).Invoke(null, new object[] { hWnd });
            if (displayField == null || hwnd == null)
                return;
            IntPtr display = (IntPtr)displayField.GetValue(null);
            IntPtr window = (IntPtr)hwndType.GetField("whole_window", BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).GetValue(hwnd);

            XWMHints hints = new XWMHints();
            hints.flags = new IntPtr(1);
            hints.input = 0;
            XSetWMHints(display, window, ref hints);
            XSetWMProtocols(display, window, new IntPtr[] { XInternAtom(display, "WM_DELETE_WINDOW", false) }, 1);
        }

        /// <summary>
        /// SW_HIDE (0) hides the window; SW_SHOWNOACTIVATE (4) and SW_SHOWNA (8) show it and leave
        /// the focus where it is; any other command shows it.
        /// </summary>
        public static bool ShowWindow(IntPtr hWnd, int nCmdShow)
        {
            System.Windows.Forms.Control control = System.Windows.Forms.Control.FromHandle(hWnd);
            if (control == null)
                return false;
            bool wasVisible = control.Visible;
            if (nCmdShow == 4 || nCmdShow == 8)
                ShowWithoutActivating(control);
            else
                control.Visible = nCmdShow != 0;
            return wasVisible;
        }

        /// <summary>
        /// Mono's X11 driver activates every form it shows, which takes the focus away; its own
        /// show call has a flag to leave the activation alone. Elsewhere the form is shown plainly.
        /// </summary>
        private static void ShowWithoutActivating(System.Windows.Forms.Control control)
        {
            Type xplatUI = typeof(System.Windows.Forms.Control).Assembly.GetType("System.Windows.Forms.XplatUI");
            FieldInfo isVisible = typeof(System.Windows.Forms.Control).GetField("is_visible", BindingFlags.Instance | BindingFlags.NonPublic);
            MethodInfo setVisible = xplatUI == null ? null : xplatUI.GetMethod("SetVisible", BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic,
                null, new Type[] { typeof(IntPtr), typeof(bool), typeof(bool) }, null);
            if (isVisible == null || setVisible == null)
            {
                control.Visible = true;
                return;
            }
            isVisible.SetValue(control, true);
            setVisible.Invoke(null, new object[] { control.Handle, true, false });
        }
    }
}
