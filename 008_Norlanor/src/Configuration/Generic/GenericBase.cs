using System.Xml.Serialization;

namespace Norlanor.Configuration.Generic
{
    /// <summary>
    /// Common part of the generic configuration nodes: a Name attribute.
    /// </summary>
    public class GenericBase
    {
        string _name;

        [XmlAttribute("Name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
    }
}
