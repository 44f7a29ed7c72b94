/*
 * Job that clears the core alert manager's current alert and then sets its state to Done.
 */
namespace Norlanor.Workflow.Jobs
{
    public class ClearCurrentAlertJob : HeadlessJob
    {
        public override void Start()
        {
            NorlanorCore.Instance.AlertManager.CurrentAlert = null;
            SetState("Done");
        }
    }
}
