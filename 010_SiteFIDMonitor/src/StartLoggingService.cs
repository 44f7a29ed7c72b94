/*
 * Starts LoggingService.Initialize on a named background thread and sets "Done" at once, without
 * waiting for initialization to finish.
 */
using System.Threading;
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
	public class StartLoggingService : HeadlessJob
	{
		public override void Start()
		{
			Thread t = new Thread(LoggingService.Initialize);
			t.IsBackground = true;
			t.Name = "Logging Thread";
            t.Start();
            this.SetState("Done");
		}
	}
}
