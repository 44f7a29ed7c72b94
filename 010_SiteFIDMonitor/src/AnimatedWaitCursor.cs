using System;
using System.Windows.Forms;
using Brimeto.LandSurveyMobile.Common;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Used to show an animated "wait" cursor on the screen when busy
    /// </summary>
    public sealed class AnimatedWaitCursor : IDisposable
    {
        private IntPtr _hLib = IntPtr.Zero;
        private IntPtr _hOldCursor = IntPtr.Zero;
        private IntPtr _hNewCursor = IntPtr.Zero;

        private long _nextRefresh;
        private long _refreshInterval;

        public AnimatedWaitCursor()
        {
            Start(null, 3000u, 12, 125);
        }

        public AnimatedWaitCursor(string dll, uint resourceId, int frameCount, int frameTimeInterval)
        {
            Start(dll, resourceId, frameCount, frameTimeInterval);
        }

        public string GetCorrectedAssemblyPath(System.Reflection.Assembly asm)
        {
            string path = asm.GetName().CodeBase;

            if (path.Contains("file:///"))
                path = path.Replace("file:///", "");

            return path;
        }

        public void Dispose()
        {
            // The old cursor is restored only if the animated one was set.
            if (_hNewCursor != IntPtr.Zero)
                NativeMethods.SetCursor(_hOldCursor);

            if (_hLib != IntPtr.Zero)
                NativeMethods.FreeLibrary(_hLib);
        }

        /// <summary>
        /// Must call this method periodically (in a timer or in a polling loop) to keep the cursor refreshed.
        /// </summary>
        public void Refresh()
        {
            // Reapply when something else replaced the cursor or a full cycle has elapsed since
            // the last set.
            if (NativeMethods.GetCursor() != _hNewCursor || LinearTime.Milliseconds >= _nextRefresh)
            {
                NativeMethods.SetCursor(_hNewCursor);
                _nextRefresh = LinearTime.Milliseconds + _refreshInterval;
            }
        }

        /// <summary>
        /// Loads a standard animated windows cursor for the specified time
        /// </summary>
        /// <param name="frameCount">How many frames animate</param>
        /// <param name="frameTimeInterval">Time in milliseconds to spend on each frame</param>
        private void Start(string dll, uint resourceId, int frameCount, int frameTimeInterval)
        {
            _hNewCursor = NativeMethods.LoadAnimatedCursor(IntPtr.Zero, 32514u, frameCount, frameTimeInterval);
            // A zero handle means the load failed, and the constructor throws before any cursor is
            // swapped.
            if (_hNewCursor == IntPtr.Zero)
                throw new ArgumentException("Could not load specified cursor");

            // Keep the previous cursor so Dispose can put it back.
            _hOldCursor = NativeMethods.SetCursor(_hNewCursor);

            // One full animation cycle; the defaults give 12 * 125 = 1500 ms.
            _refreshInterval = frameCount * frameTimeInterval;
        }
    }
}
