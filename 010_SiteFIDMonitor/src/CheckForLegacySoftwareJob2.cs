using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class CheckForLegacySoftwareJob2 : HeadlessJob
    {
        public override void Start()
        {
            // Upgrade runs only when the root directory is missing but the
            // BrimetoDataSystemFilesDirectory directory exists; every other combination skips it.
            if (!System.IO.Directory.Exists(SiteMasterData.RootDirectory) &&
                System.IO.Directory.Exists(SiteMasterData.BrimetoDataSystemFilesDirectory))
            {
                SetState("PerformLegacyUpgrade");
                return;
            }

            SetState("SkipLegacyUpgrade");
        }
    }
}
