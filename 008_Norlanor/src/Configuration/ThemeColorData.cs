/*
 * Holds one named theme color, read from an XML "color" element through its key, red, green and
 * blue attributes, and turns it into a System.Drawing Color.
 */
using System;
using System.Xml.Serialization;
using System.Drawing;

namespace Norlanor.Configuration
{
    [XmlTypeAttribute("color")]
    public class ThemeColorData
    {
        private string _key;
        private byte _red;
        private byte _green;
        private byte _blue;

        [XmlAttribute("key")]
        public string Key
        {
            get { return _key; }
            // The key is stored lowercased, whatever case the XML uses. A null value throws here,
            // because ToLower is called on it.
            set { _key = value.ToLower(); }
        }

        [XmlAttribute("red")]
        public byte Red
        {
            get { return _red; }
            set { _red = value; }
        }

        [XmlAttribute("green")]
        public byte Green
        {
            get { return _green; }
            set { _green = value; }
        }

        [XmlAttribute("blue")]
        public byte Blue
        {
            get { return _blue; }
            set { _blue = value; }
        }

        public Color ToColor()
        {
            // Called with only three components, FromArgb gives a fully opaque color with alpha
            // 255.
            return Color.FromArgb(_red, _green, _blue);
        }
    }
}
