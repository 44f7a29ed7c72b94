/*
 * A headless workflow job that gets the "FIDService" plug-in, tells it to stop response-time
 * measurement, then sets the job state to "Done".
 */
using Norlanor.Workflow.Jobs;
using Norlanor;
using SiteFID_Monitor;

namespace SiteFID_Monitor
{
    public class StopResponseTimeJob : HeadlessJob
    {

        /// <summary>
        /// Override abstract class's Start() method
        /// </summary>
        public override void Start()
        {
            FIDService aFIDService = null;
            aFIDService = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            aFIDService.StopResponseTime();
            SetState("Done");
        }
    }
}
