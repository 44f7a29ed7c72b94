/*
 * Holds the XML-mapped plug-in manifest. The manifest is a list of per-device entries, and each
 * entry carries a device key and the plug-in type descriptions to load for that device.
 * GetPlugInTypeInfoListByDevice picks one device's list by key.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("plugInManifest")]
    public class PlugInManifest
    {
        List<PlugInDeviceInfo> _plugInDeviceInfoList;

        [XmlElement("plugInDeviceInfo")]
        public List<PlugInDeviceInfo> PlugInDeviceInfoList
        {
            get { return _plugInDeviceInfoList; }
            set { _plugInDeviceInfoList = value; }
        }

        public PlugInManifest()
        {
            // Starting with an empty list means a manifest with no device elements still yields an
            // empty list rather than null.
            _plugInDeviceInfoList = new List<PlugInDeviceInfo>();
        }

        public List<PlugInTypeInfo> GetPlugInTypeInfoListByDevice(string deviceKey)
        {
            List<PlugInTypeInfo> plugInTypeInfoList = null;
            // Entries are scanned in order and the scan stops at the first key that matches
            // ignoring case, so with duplicate keys the earlier entry wins. Each DeviceKey is the
            // target of Equals, so an entry with a null key throws.
            for (int i = 0; i < _plugInDeviceInfoList.Count; i++)
            {
                if (_plugInDeviceInfoList[i].DeviceKey.Equals(deviceKey, StringComparison.OrdinalIgnoreCase))
                {
                    // This is the entry's own list, not a copy, so changes the caller makes show
                    // up in the manifest.
                    plugInTypeInfoList = _plugInDeviceInfoList[i].PlugInTypeInfoList;
                    break;
                }
            }
            // No match, or a matching entry whose list is null, yields a fresh empty list.
            if (plugInTypeInfoList == null)
                plugInTypeInfoList = new List<PlugInTypeInfo>();
            return plugInTypeInfoList;
        }
    }

    [XmlType("plugInDeviceInfo")]
    public class PlugInDeviceInfo
    {
        string _deviceKey;
        List<PlugInTypeInfo> _plugInTypeInfoList;

        [XmlAttribute("deviceKey")]
        public string DeviceKey
        {
            get { return _deviceKey; }
            set { _deviceKey = value; }
        }

        [XmlElement("plugInTypeInfo")]
        public List<PlugInTypeInfo> PlugInTypeInfoList
        {
            get { return _plugInTypeInfoList; }
            set { _plugInTypeInfoList = value; }
        }

        public PlugInDeviceInfo()
        {
            // An entry whose XML element has no deviceKey attribute keeps the key "default".
            _deviceKey = "default";
            _plugInTypeInfoList = new List<PlugInTypeInfo>();
        }
    }
}
