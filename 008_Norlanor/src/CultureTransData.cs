using System.Xml.Serialization;

namespace Norlanor
{
    /// <summary>
    /// Maps a trans element: one text of a culture under its key.
    /// </summary>
    [XmlType("trans")]
    public class CultureTransData
    {
        string _key;
        string _value;

        [XmlAttribute("key")]
        public string Key
        {
            get { return _key; }
            set { _key = value; }
        }

        [XmlAttribute("value")]
        public string Value
        {
            get { return _value; }
            set { _value = value; }
        }
    }
}
