/*
 * Stops the FIDService background reading and ends the workflow step with state "Done".
 */
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;

namespace SiteFID_Monitor
{
    public class StopBackgroundCaptureJob : HeadlessJob
    {
        public override void Start()
        {
            FIDService fs = null;
            fs = (FIDService) NorlanorCore.Instance.GetPlugIn(@"FIDService");

            fs.StopBackgroundReading();
            SetState("Done");
        }
    }
}
