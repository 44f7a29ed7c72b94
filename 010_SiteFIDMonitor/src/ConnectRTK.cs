/*
 * Asks the position service to connect to an external correction source, then sets the state
 * "Done" straight away.
 */
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class ConnectRTK : HeadlessJob
    {
        public override void Start()
        {
            PositionService.ConnectToExternalCorrectionSource();
            SetState("Done");
        }
    }
}
