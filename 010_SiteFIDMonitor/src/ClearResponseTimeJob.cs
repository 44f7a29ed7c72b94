/*
 * A headless workflow job that fetches the FIDService plug-in, clears its response time, then
 * reports Done.
 */
using Norlanor;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class ClearResponseTimeJob : HeadlessJob
    {
        public override void Start()
        {
            FIDService fidService = null;
            fidService = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            fidService.ClearResponseTime();
            this.SetState("Done");
        }
    }
}
