/*
 * Describes the device through the attributes of a deviceInfo element that XmlSerializer reads: a
 * key, a platform id, OEM text and the screen width and height. The serializer builds it with the
 * parameterless constructor and then sets only the attributes that are present.
 */
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("deviceInfo")]
    public class DeviceInfo
    {
        string _deviceKey;
        string _devicePlatformID;
        string _oemInfo;
        int _screenWidth;
        int _screenHeight;

        [XmlAttribute("deviceKey")]
        public string DeviceKey
        {
            get { return _deviceKey; }
            set { _deviceKey = value; }
        }

        [XmlAttribute("devicePlatformID")]
        public string DevicePlatformID
        {
            get { return _devicePlatformID; }
            set { _devicePlatformID = value; }
        }

        [XmlAttribute("oemInfo")]
        public string OEMInfo
        {
            get { return _oemInfo; }
            set { _oemInfo = value; }
        }

        [XmlAttribute("screenWidth")]
        public int ScreenWidth
        {
            get { return _screenWidth; }
            set { _screenWidth = value; }
        }

        [XmlAttribute("screenHeight")]
        public int ScreenHeight
        {
            get { return _screenHeight; }
            set { _screenHeight = value; }
        }

        /// <summary>
        /// The strings start empty, so an element without one of these attributes yields empty text
        /// rather than null. A missing screen size stays 0.
        /// </summary>
        public DeviceInfo()
        {
            _deviceKey = string.Empty;
            _devicePlatformID = string.Empty;
            _oemInfo = string.Empty;
        }
    }
}
