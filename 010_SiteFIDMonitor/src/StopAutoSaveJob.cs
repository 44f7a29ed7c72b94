/*
 * Stops the FIDService auto-save thread. Any exception, including a failed plugin lookup, is
 * logged and swallowed, so the step always ends in state "Done".
 */
using System;

using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;

namespace SiteFID_Monitor
{
    public class StopAutoSaveJob : HeadlessJob
    {
        public override void Start()
        {
            FIDService fs = null;
            try
            {
                fs = (FIDService)NorlanorCore.Instance.GetPlugIn(@"FIDService");

                fs.StopAutoSaveThread();
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', @"Auto save thread did not start due to the following exception:" + ex.Message);
            }

            SetState("Done");
        }
    }
}
