namespace SiteFID_Monitor
{
    /// <summary>
    /// Export switches saving off while it writes its temporary files and on again after.
    /// </summary>
    public static class Logger
    {
        public static bool okToSave = true;
    }
}
