/*
 * A headless workflow job that does no work and immediately reports Done.
 */
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class PrepTestDataJob : HeadlessJob
    {
        public override void Start()
        {
            this.SetState("Done");
        }
    }
}
