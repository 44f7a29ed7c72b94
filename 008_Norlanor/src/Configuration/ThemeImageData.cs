using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    /// <summary>
    /// An image of a theme: its key and its file, relative to the theme file's folder.
    /// </summary>
    [XmlType("image")]
    public class ThemeImageData
    {
        private string _key;
        private string _fileName;

        [XmlAttribute("key")]
        public string Key
        {
            get { return _key; }
            set { _key = value.ToLower(); }
        }

        [XmlAttribute("fileName")]
        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }
    }
}
