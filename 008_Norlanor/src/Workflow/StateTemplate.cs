using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    /// <summary>
    /// Maps a "State" element: a state a step may end in and the ID of the step that follows it.
    /// Without NextStepID the workflow ends in that state.
    /// </summary>
    [XmlType("State")]
    public class StateTemplate
    {
        string _name;
        string _nextStepID;

        [XmlAttribute("Name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlAttribute("NextStepID")]
        public string NextStepID
        {
            get { return _nextStepID; }
            set { _nextStepID = value; }
        }
    }
}
