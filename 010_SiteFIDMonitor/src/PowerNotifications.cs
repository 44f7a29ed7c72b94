namespace SiteFID_Monitor
{
    /// <summary>
    /// The handheld's idle timer, which turns the screen off when nothing happens.
    /// </summary>
    public static class PowerNotifications
    {
        /// <summary>Tells the device it is in use. This machine has no idle timer to reset.</summary>
        public static void IdleTimerReset()
        {
        }
    }
}
