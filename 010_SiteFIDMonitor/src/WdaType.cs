namespace SiteFID_Monitor
{
    /// <summary>
    /// The kind of WDA adapter reading: Basic frames give the reading alone, Enhanced ones more.
    /// </summary>
    public enum WdaType
    {
        Basic,
        Enhanced
    }
}
