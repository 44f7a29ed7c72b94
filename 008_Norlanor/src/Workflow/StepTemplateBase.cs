/*
 * Defines the XML shape of a workflow step template. It has Name and ID attributes plus States,
 * Settings and Variables child elements, each held in a list wrapper. ExternalWorkflowTemplate
 * adds a Path attribute and maps to the XML type name ExternalWF.
 */
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
	public class StepTemplateBase
    {
        string _id;
        string _name;
        StateTemplateList _stateTemplateList;
        SettingTemplateList _settingTemplateList;
        VariableTemplateList _variableTemplateList;

        [XmlAttribute("Name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlAttribute("ID")]
        public string ID
        {
            get { return _id; }
            set { _id = value; }
        }

        [XmlElement("States")]
        public StateTemplateList StateTemplateList
        {
            get { return _stateTemplateList; }
            set { _stateTemplateList = value; }
        }

        [XmlElement("Settings")]
        public SettingTemplateList SettingTemplateList
        {
            get { return _settingTemplateList; }
            set { _settingTemplateList = value; }
        }

        [XmlElement("Variables")]
        public VariableTemplateList VariableTemplateList
        {
            get { return _variableTemplateList; }
            set { _variableTemplateList  = value; }
        }

        public StepTemplateBase()
        {
            // All three wrappers start empty, so a step whose XML lacks one of the child elements
            // still has a non-null wrapper.
            _settingTemplateList = new SettingTemplateList();
            _stateTemplateList = new StateTemplateList();
            _variableTemplateList = new VariableTemplateList();
        }
    }

    [XmlType("ExternalWF")]
    public class ExternalWorkflowTemplate: StepTemplateBase
    {
        /// <summary>
        /// The path is stored exactly as given; no token expansion happens here.
        /// </summary>
        string _path;

        [XmlAttribute("Path")]
        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }
    }
}
