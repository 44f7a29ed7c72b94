/*
 * Wraps workflow-level variable templates for XML, each written as a WFVariable element inside the
 * wrapper. The constructor creates an empty list, so an element without children still gives a
 * usable list.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    [XmlTypeAttribute("WFVariables")]
    public class WFVariableTemplateList
    {
		List<WFVariableTemplate> _wfVariableTemplates;

        [XmlElement(Type = typeof(WFVariableTemplate), ElementName = "WFVariable")]
        public List<WFVariableTemplate> WFVariableTemplates
        {
            get { return _wfVariableTemplates; }
            set { _wfVariableTemplates = value; }
        }

        public WFVariableTemplateList()
        {
            _wfVariableTemplates = new List<WFVariableTemplate>();
        }
    }
}
