/*
 * A headless workflow job that fetches the FIDService plug-in, asks it to start a background
 * reading, then reports Done.
 */
using Norlanor;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class StartBackgroundCaptureJob : HeadlessJob
    {
        public override void Start()
        {
            FIDService fidService = null;
            fidService = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            fidService.StartBackgroundReading();
            this.SetState("Done");
        }
    }
}
