using System;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    /// <summary>
    /// Maps a "WFVariable" element: a variable of the workflow with its type and initial value.
    /// </summary>
    [XmlType("WFVariable")]
    public class WFVariableTemplate
    {
        string _name;
        string _typeString;
        string _valueString;

        [XmlAttribute("Name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlAttribute("Type")]
        public string TypeString
        {
            get { return _typeString; }
            set { _typeString = value; }
        }

        [XmlAttribute("Value")]
        public string ValueString
        {
            get { return _valueString; }
            set { _valueString = value; }
        }

        /// <summary>
        /// The initial value converted to Type; null when either is missing.
        /// </summary>
        [XmlIgnore]
        public object InitialValue
        {
            get
            {
                if (_valueString == null || string.IsNullOrEmpty(_typeString))
                    return null;
                return Convert.ChangeType(_valueString, Type.GetType(_typeString, true), null);
            }
        }
    }
}
