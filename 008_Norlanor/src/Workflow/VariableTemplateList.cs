/*
 * Wraps a step's variable templates so XmlSerializer writes each one as a Variable element
 * directly inside the wrapper element. The list starts empty rather than null.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    [XmlType("Variables")]
    public class VariableTemplateList
    {
        List<VariableTemplate> _variableTemplates;

        [XmlElement(Type = typeof(VariableTemplate), ElementName= "Variable")]
        public List<VariableTemplate> VariableTemplates
        {
            get { return _variableTemplates; }
            set { _variableTemplates = value; }
        }

        public VariableTemplateList()
        {
            _variableTemplates = new List<VariableTemplate>();
        }
    }
}
