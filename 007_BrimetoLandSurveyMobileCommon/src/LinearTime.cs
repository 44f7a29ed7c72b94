using System;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Contrived class to avoid problems with the windows tick count periodically wrapping.  
    /// Clients could perform their own upper bits but this class is a relatively simple way as
    /// long as it is used all the time to share the same coordinate system.
    /// </summary>
    /// <example>
    /// long timeMs = LinearTime.Milliseconds; // 6554765532;
    /// </example>
    public static class LinearTime
    {
        /// <summary>
        /// wrap is 2^32. Each change of the tick count from non-negative to negative adds one wrap
        /// to offset.
        /// </summary>
        private static long offset = 0, previous = 0; const long wrap = 0x100000000L;
        private static object sync = new Object();

        /// <summary>
        /// Returns a nondecreasing time value: i.e. it is never decreasing
        /// </summary>
        /// <example>55925301805996</example>
        public static long Milliseconds
        {
            get
            {
                // The lock keeps the offset and previous updates atomic across threads.
                lock (sync)
                {
                    // Example: 2147483647 is followed by -2147483648, so offset becomes 4294967296
                    // and the result is 2147483648, continuing the count. A first reading that is
                    // negative adds a wrap at once.
                    int milliseconds = Environment.TickCount;

                    // Tick count turns negative after about 24.9 days- see Environment.TickCount documentation
                    if (milliseconds < 0 && previous >= 0)
                        offset += wrap;

                    previous = milliseconds;

                    return milliseconds + offset;
                }
            }
        }
    }
}
