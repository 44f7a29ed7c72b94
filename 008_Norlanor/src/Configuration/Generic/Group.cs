/*
 * Describes one node of a nested configuration tree read from XML: each Group holds further
 * groups, its Element children and a wrapped list of ExtAttribute items.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor.Configuration.Generic
{
    [XmlTypeAttribute("Group")]
    public class Group : GenericBase
    {
        string _name;
        List<Group> _subGroups;
        List<Element> _childElements;
        List<ExtAttribute> _extAttrs;

        /// <summary>
        /// Repeated Group elements sit directly inside this one with no wrapper element, unlike the
        /// ExtAttributes list.
        /// </summary>
        [XmlElement("Group")]
        public List<Group> SubGroups
        {
            get { return _subGroups; }
            set { _subGroups = value; }
        }

        [XmlElement("Element")]
        public List<Element> ChildElements
        {
            get { return _childElements; }
            set { _childElements = value; }
        }

        [XmlArray("ExtAttributes")]
        [XmlArrayItem(typeof(ExtAttribute))]
        public List<ExtAttribute> ExtAttributres
        {
            get { return _extAttrs; }
            set { _extAttrs = value; }
        }

        public Group()
        { }
        
    }
}
