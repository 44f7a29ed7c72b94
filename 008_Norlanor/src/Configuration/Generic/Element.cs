/*
 * Binds a Key, DataType and Value attribute, keeping the text of Value raw in StringValue and
 * converting it only on demand.
 */
using System.Xml.Serialization;

namespace Norlanor.Configuration.Generic
{
    /// <summary>
    /// A keyed value of a generic configuration group. Value is typed by DataType.
    /// </summary>
    [XmlType("Element")]
    public class Element
    {
        /// <summary>
        /// No constructor sets these, so a missing Key or Value stays null and a missing DataType
        /// takes the enum's zero value.
        /// </summary>
        string _key;
        string _stringValue;
        DataTypeEnum _dataType;

        [XmlAttribute("Key")]
        public string Key
        {
            get { return _key; }
            set { _key = value; }
        }

        [XmlAttribute("DataType")]
        public DataTypeEnum DataType
        {
            get { return _dataType; }
            set { _dataType = value; }
        }

        [XmlAttribute("Value")]
        public string StringValue
        {
            get { return _stringValue; }
            set { _stringValue = value; }
        }

        /// <summary>
        /// Not serialized. Each read recomputes it through DataTypeHelper from DataType and
        /// StringValue, so changing either property changes the next result.
        /// </summary>
        [XmlIgnore]
        public object Value
        {
            get { return DataTypeHelper.CalculateTypedValue(_dataType, _stringValue); }
        }
    }
}
