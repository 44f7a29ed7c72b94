/*
 * Describes one theme file for XML serialization, with its name, description and file name all
 * stored as attributes of a themeFileInfo element.
 */
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("themeFileInfo")]
    public class ThemeFileInfo
    {
        string _name;
        string _description;
        string _fileName;

        [XmlAttribute("name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        /// <summary>
        /// Serialized under the shorter attribute name desc, not description.
        /// </summary>
        [XmlAttribute("desc")]
        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }

        [XmlAttribute("fileName")]
        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }
    }
}
