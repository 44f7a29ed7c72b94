/*
 * Maps a Settings XML element with Setting children directly inside it; the constructor starts an
 * empty list, so a job without settings can still be iterated.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor.Workflow
{
    [XmlTypeAttribute("Settings")]
    public class SettingTemplateList
    {
        List<SettingTemplate> _settingTemplates;
        [XmlElement("Setting", typeof(SettingTemplate))]
        public List<SettingTemplate> SettingTemplates
        {
            get { return _settingTemplates; }
            set { _settingTemplates = value; }
        }

        public SettingTemplateList()
        {
            _settingTemplates = new List<SettingTemplate> ();
        }
    }
}
