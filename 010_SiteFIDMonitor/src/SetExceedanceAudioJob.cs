/*
 * A headless workflow job that copies its EnableExceedanceAudio value onto the FIDService plug-in
 * and reports Done; the property must be set before Start, as it otherwise stays false.
 */
using Norlanor;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class SetExceedanceAudioJob : HeadlessJob
    {
        private bool m_enableExceedanceAudio;
        public bool EnableExceedanceAudio
        {
            get { return m_enableExceedanceAudio; }
            set { m_enableExceedanceAudio = value; }
        }
        public override void Start()
        {
            FIDService fidService = null;
            fidService = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            fidService.EnableExceedanceAudio = m_enableExceedanceAudio;
            this.SetState("Done");
        }
        
    }
}
