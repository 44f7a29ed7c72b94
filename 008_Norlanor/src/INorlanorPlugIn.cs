namespace Norlanor
{
    /// <summary>
    /// Interface to use when defining plug-ins in an assembly
    /// </summary>
    public interface INorlanorPlugIn
    {
        /// <summary>
        /// unique key name of plug-in defined by class
        /// </summary>
        string PlugInKey { get; set; }

        /// <summary>
        /// Called when plug-in should show a configuration UI
        /// </summary>
        /// <returns>true if successfull</returns>
        bool ConfigurePlugIn();

        /// <summary>
        /// Called when system is starting PlugIn
        /// </summary>
        bool StartPlugIn();

        /// <summary>
        /// Called when system is stopping PlugIn - "clean-up" process
        /// </summary>
        bool StopPlugIn();
    }
}
