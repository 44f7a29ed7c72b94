/*
 * Turns off position breadcrumb tracking on the FIDService plug-in, looked up by key, and sets the
 * job state to Done.
 */
using Norlanor;
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
namespace SiteFID_Monitor
{
    public class StopPositionTrackingJob : HeadlessJob
    {
        public override void Start()
        {
            FIDService fc = null;
            fc = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            fc.TrackPositionBreadcrumbs = false;
            
            SetState("Done");
        }
    }
}
