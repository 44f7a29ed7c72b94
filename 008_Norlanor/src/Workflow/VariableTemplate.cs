using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    public enum VariableDirection
    {
        In,
        Out,
        InOut
    }

    /// <summary>
    /// Maps a "Variable" element of a step: the step's property (or, for a sub-workflow, its
    /// workflow variable) Name is bound to the workflow variable WFVariable. In is copied into the
    /// step before it starts, Out back when it is done.
    /// </summary>
    [XmlType("Variable")]
    public class VariableTemplate
    {
        string _name;
        string _wfVariable;
        VariableDirection _direction;

        [XmlAttribute("Name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlAttribute("WFVariable")]
        public string WFVariable
        {
            get { return _wfVariable; }
            set { _wfVariable = value; }
        }

        [XmlAttribute("Direction")]
        public VariableDirection Direction
        {
            get { return _direction; }
            set { _direction = value; }
        }
    }
}
