using System.Xml.Serialization;

namespace Norlanor.Configuration.Generic
{
    /// <summary>
    /// An extended attribute of a generic configuration group.
    /// </summary>
    [XmlType("ExtAttribute")]
    public class ExtAttribute : GenericBase
    {
    }
}
