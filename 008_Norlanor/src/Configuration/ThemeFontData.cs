/*
 * Binds a theme's font element (key, family name, size and style), which ToFont turns into a Font.
 */
using System.Drawing;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("font")]
    public class ThemeFontData
    {
        private string _key;
        private string _name;
        private float _size;
        private FontStyle _style;

        [XmlAttribute("key")]
        public string Key
        {
            get { return _key; }
            // Lowercased with the current culture when set, so keys in the file that differ only
            // in case become equal. A null key throws here.
            set { _key = value.ToLower(); }
        }

        [XmlAttribute("name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlAttribute("size")]
        public float Size
        {
            get { return _size; }
            set { _size = value; }
        }

        /// <summary>
        /// Flags such as "Bold Italic".
        /// </summary>
        [XmlAttribute("style")]
        public FontStyle Style
        {
            get { return _style; }
            set { _style = value; }
        }

        public Font ToFont()
        {
            // Makes a new Font on each call and does not keep it, so disposing it falls to the
            // caller.
            return new Font(_name, _size, _style);
        }
    }
}
