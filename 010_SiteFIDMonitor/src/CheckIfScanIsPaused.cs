/*
 * Workflow step that looks up the FIDService plug-in and ends in state "ScanPaused" if the user
 * paused the integrated scan, otherwise in "Done".
 */
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
	/// <summary>
	/// Summary description for CheckIfScanIsPaused.
	/// </summary>
	public class CheckIfScanIsPaused:HeadlessJob
	{
		public override void Start()
		{
			FIDService srv = (FIDService)Norlanor.NorlanorCore.Instance.GetPlugIn("FIDService");
			if(srv.UserPausedIntegratedScan)
			{
				this.SetState("ScanPaused");
			}
			else
			{
				this.SetState("Done");
			}
		}
	}
}
