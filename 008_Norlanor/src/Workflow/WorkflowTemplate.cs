/*
 * Is the deserialized root that Workflow reads. Its constructor seeds one variable per entry of
 * WFVariableTemplateList, and Start looks up StartStepID among StepTemplateList's steps. FindStep
 * throws ArgumentException when no step has that ID.
 */
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    /// <summary>
    /// Maps a workflow file: the root "Workflow" element with the StartStepID attribute, its
    /// variables (WFVariables) and its steps (Steps).
    /// </summary>
    [XmlType("Workflow")]
    public class WorkflowTemplate
    {
        string _startStepID;
        WFVariableTemplateList _wfVariableTemplateList;
        StepTemplateList _stepTemplateList;

        [XmlAttribute("StartStepID")]
        public string StartStepID
        {
            get { return _startStepID; }
            set { _startStepID = value; }
        }

        [XmlElement("WFVariables")]
        public WFVariableTemplateList WFVariableTemplateList
        {
            get { return _wfVariableTemplateList; }
            set { _wfVariableTemplateList = value; }
        }

        [XmlElement("Steps")]
        public StepTemplateList StepTemplateList
        {
            get { return _stepTemplateList; }
            set { _stepTemplateList = value; }
        }

        /// <summary>
        /// Both lists start empty, so a file without WFVariables or Steps still gives the Workflow
        /// constructor's loop and FindStep a list to walk.
        /// </summary>
        public WorkflowTemplate()
        {
            _wfVariableTemplateList = new WFVariableTemplateList();
            _stepTemplateList = new StepTemplateList();
        }
    }
}
