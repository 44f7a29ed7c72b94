/*
 * Starts position post-processing through PositionService, then sets the job state to Done.
 */
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;

namespace SiteFID_Monitor
{
    public class ConnectPPK : HeadlessJob
    {
        public override void Start()
        {
            PositionService.StartPostProcessing();
            SetState("Done");
        }
    }
}
