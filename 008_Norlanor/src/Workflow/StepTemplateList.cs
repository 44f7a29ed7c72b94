/*
 * Holds the steps that Workflow searches by ID. The two XmlElement attributes on one list let
 * XmlSerializer build a JobTemplate or an ExternalWorkflowTemplate from each child's element name.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    /// <summary>
    /// Maps the "Steps" element: Job and ExternalWF children in document order.
    /// </summary>
    [XmlType("Steps")]
    public class StepTemplateList
    {
        List<StepTemplateBase> _stepTemplates;

        [XmlElement("Job", typeof(JobTemplate))]
        [XmlElement("ExternalWF", typeof(ExternalWorkflowTemplate))]
        public List<StepTemplateBase> StepTemplates
        {
            get { return _stepTemplates; }
            set { _stepTemplates = value; }
        }

        public StepTemplateList()
        {
            // The list starts out non-null, so Workflow.FindStep can call Find on it even when no
            // steps were read.
            _stepTemplates = new List<StepTemplateBase>();
        }
    }
}
