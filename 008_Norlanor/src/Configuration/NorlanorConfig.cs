/*
 * XmlSerializer reads this from a norlanorConfig element: the parameterless constructor sets the
 * defaults, then each attribute or child element that is present replaces its default. Four
 * attributes carry the workflow names, the power-notification switch and the log level. Three
 * child elements carry the manifests, each read as its own nested serializable type.
 */
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    /// <summary>
    /// Maps config\NorlanorConfig.xml: the main and common workflow file names (bare names in the
    /// workflows folder), the device, plug-in and theme manifests, and the log level.
    /// </summary>
    [XmlType("norlanorConfig")]
    public class NorlanorConfig
    {
        string _mainWorkflowFile;
        string _commonWorkflowFile;
        bool _notifyOnPowerStateTransitions;
        LogLevel _logLevel;
        DeviceManifest _deviceManifest;
        PlugInManifest _plugInManifest;
        ThemeManifest _themeManifest;

        [XmlAttribute("mainWorkflowFile")]
        public string MainWorkflowFile
        {
            get { return _mainWorkflowFile; }
            set { _mainWorkflowFile = value; }
        }

        [XmlAttribute("commonWorkflowFile")]
        public string CommonWorkflowFile
        {
            get { return _commonWorkflowFile; }
            set { _commonWorkflowFile = value; }
        }

        [XmlAttribute("notifyOnPowerStateTransitions")]
        public bool NotifyOnPowerStateTransitions
        {
            get { return _notifyOnPowerStateTransitions; }
            set { _notifyOnPowerStateTransitions = value; }
        }

        /// <summary>
        /// The levels LogManager writes once configured, as a list of flags ("ERROR WARN INFO").
        /// </summary>
        [XmlAttribute("logLevel")]
        public LogLevel LogLevel
        {
            get { return _logLevel; }
            set { _logLevel = value; }
        }

        [XmlElement("deviceManifest")]
        public DeviceManifest DeviceManifest
        {
            get { return _deviceManifest; }
            set { _deviceManifest = value; }
        }

        [XmlElement("plugInManifest")]
        public PlugInManifest PlugInManifest
        {
            get { return _plugInManifest; }
            set { _plugInManifest = value; }
        }

        [XmlElement("themeManifest")]
        public ThemeManifest ThemeManifest
        {
            get { return _themeManifest; }
            set { _themeManifest = value; }
        }

        /// <summary>
        /// Defaults for a file that leaves things out: empty workflow names, every log level (ALL),
        /// notifications off as bool's default, and ready-made manifests, so code reading a file
        /// without a manifest element still gets an empty manifest object.
        /// </summary>
        public NorlanorConfig()
        {
            _mainWorkflowFile = string.Empty;
            _commonWorkflowFile = string.Empty;
            _logLevel = LogLevel.ALL;
            _deviceManifest = new DeviceManifest();
            _plugInManifest = new PlugInManifest();
            _themeManifest = new ThemeManifest();
        }
    }
}
