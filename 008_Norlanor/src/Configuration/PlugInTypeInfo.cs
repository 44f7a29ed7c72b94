/*
 * Describes one plug-in as XML attributes: its key, whether it starts automatically, and the type
 * and assembly names that identify it.
 */
using System;
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("plugInTypeInfo")]
    public class PlugInTypeInfo
    {
        string _plugInKey;
        bool _autoStart;
        string _typeName;
        string _assemblyName;

        [XmlAttribute("plugInKey")]
        public string PlugInKey
        {
            get { return _plugInKey; }
            // Keys are stored lowercased, e.g. "Scanner" becomes "scanner". Assigning null throws
            // because ToLower is called on it.
            set { _plugInKey = value.ToLower(); }
        }

        [XmlAttribute("autoStart")]
        public bool AutoStart
        {
            get { return _autoStart; }
            set { _autoStart = value; }
        }

        [XmlAttribute("typeName")]
        public string TypeName
        {
            get { return _typeName; }
            set { _typeName = value; }
        }

        [XmlAttribute("assemblyName")]
        public string AssemblyName
        {
            get { return _assemblyName; }
            set { _assemblyName = value; }
        }

        public PlugInTypeInfo()
        {
            _plugInKey = string.Empty;
            // A plug-in starts automatically unless its XML sets autoStart to false.
            _autoStart = true;
            _typeName = string.Empty;
            _assemblyName = string.Empty;
        }
    }
}
