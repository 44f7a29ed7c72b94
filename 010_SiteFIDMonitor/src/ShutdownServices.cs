/*
 * Workflow step that notifies the logging service of shutdown, then ends in state "Done".
 */
using Norlanor.Workflow.Jobs;
using SiteFID_Monitor;

namespace SiteFID_Monitor
{
	/// <summary>
	/// Summary description for ShutDownServices.
	/// </summary>
	public class ShutdownServices:HeadlessJob
	{
        public override void Start()
        {
            LoggingService.OnShutdown();
            SetState("Done");
        }
	}
}
