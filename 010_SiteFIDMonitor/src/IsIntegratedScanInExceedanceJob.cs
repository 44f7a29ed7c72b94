/*
 * Workflow decision step: with no current scan it ends "Done". Otherwise it ends "InExceedance"
 * when the scan's integrated PPM reaches the FIDService plugin's exceedance level, equality
 * included.
 */
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;

namespace SiteFID_Monitor
{
    public class IsIntegratedScanInExceedanceJob : HeadlessJob
    {
        public override void Start()
        {
            if (FIDService.CurrentScan == null)
            {
                SetState("Done");
            }
            else
            {
                FIDService fs = null;
                fs = (FIDService)NorlanorCore.Instance.GetPlugIn(@"FIDService");

                if (FIDService.CurrentScan.IntegratedPPM >= fs.IntegratedExceedancePPM) SetState("InExceedance");
                else SetState("Done");
            }
        }
    }
}
