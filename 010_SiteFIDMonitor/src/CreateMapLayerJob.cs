/*
 * This job only sets its state to Done. Each read of MapLayer builds a new SiteMap, so callers
 * never share one instance.
 */
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;
using InTheHand.Net.Bluetooth;
using ENG.GPS.WM;

namespace SiteFID_Monitor
{
    public class CreateMapLayerJob : HeadlessJob
    {
        public SiteMap MapLayer
        {
            get
            {
                return new SiteMap();
            }
        }
        public override void Start()
        {
            SetState("Done");
        }
    }
}
