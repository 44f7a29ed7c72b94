/*
 * XML-serializable root whose device entries are written as repeated deviceInfo elements.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("deviceManifest")]
    public class DeviceManifest
    {
        List<DeviceInfo> _deviceInfoList;

        [XmlElement("deviceInfo")]
        public List<DeviceInfo> DeviceInfoList
        {
            get { return _deviceInfoList; }
            set { _deviceInfoList = value; }
        }

        public DeviceManifest()
        {
            // Starts empty rather than null, so an unfilled manifest can still be enumerated.
            _deviceInfoList = new List<DeviceInfo>();
        }
    }
}
