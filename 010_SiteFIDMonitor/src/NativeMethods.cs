using System;
using System.Windows.Forms;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The Windows CE calls the program makes, done here with Windows Forms: the cursor is the
    /// forms cursor, and the animated wait cursor is the wait cursor. A reboot is refused, as
    /// there is no handheld to reboot.
    /// </summary>
    internal static class NativeMethods
    {
        public const int POWER_STATE_RESET = 0x00800000;
        private const int ERROR_NOT_SUPPORTED = 50;

        /// <summary>Sets the cursor of the screen and hands back the one before.</summary>
        public static IntPtr SetCursor(IntPtr cursor)
        {
            IntPtr previous = GetCursor();
            Cursor.Current = cursor == IntPtr.Zero ? Cursors.Default : new Cursor(cursor);
            return previous;
        }

        public static IntPtr GetCursor()
        {
            return Cursor.Current == null ? IntPtr.Zero : Cursor.Current.Handle;
        }

        /// <summary>No library is loaded for the cursor, so there is none to free.</summary>
        public static bool FreeLibrary(IntPtr library)
        {
            return library == IntPtr.Zero;
        }

        /// <summary>The system wait cursor (32514, IDC_WAIT) stands for every animated cursor.</summary>
        public static IntPtr LoadAnimatedCursor(IntPtr instance, uint resourceId, int frameCount, int frameTimeInterval)
        {
            return Cursors.WaitCursor.Handle;
        }

        public static int SetSystemPowerState(string systemState, int stateFlags, int options)
        {
            return ERROR_NOT_SUPPORTED;
        }
    }
}
