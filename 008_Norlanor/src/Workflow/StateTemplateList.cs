/*
 * Maps a States XML element with State children directly inside it; the constructor starts the
 * list empty, so it is not null when no states appear.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    [XmlTypeAttribute("States")]
    public class StateTemplateList
    {
        List<StateTemplate> _stateTemplates;
        [XmlElement("State", typeof(StateTemplate))]
        public List<StateTemplate> StateTemplates
        {
            get { return _stateTemplates; }
            set { _stateTemplates = value; }
        }

        public StateTemplateList()
        {            
            _stateTemplates = new List<StateTemplate>();
        }

    }
}
