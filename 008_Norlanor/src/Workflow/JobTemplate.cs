/*
 * Maps a Job XML element whose AssemblyName and ClassName attributes tell JobFactory which
 * assembly file to load from the application path and which class to create.
 */
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    [XmlTypeAttribute("Job")]
    public class JobTemplate : StepTemplateBase
    {
        private string _assemblyName;

        [XmlAttribute("AssemblyName")]
        public string AssemblyName
        {
            get { return _assemblyName; }
            set { _assemblyName = value; }
        }

        private string _className;

        [XmlAttribute("ClassName")]
        public string ClassName
        {
            get { return _className; }
            set { _className = value; }
        }
    }
}
