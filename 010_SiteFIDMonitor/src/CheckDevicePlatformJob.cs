/*
 * Headless workflow step that routes on the device model: it sets the state "OnNomad" when the
 * device reports the Nomad model, and "NotOnNomad" for any other model.
 */
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;
using Brimeto.LandSurveyMobile.Common;

namespace SiteFID_Monitor
{
    public class CheckDevicePlatformJob : HeadlessJob
    {
        public override void Start()
        {
            if (MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
            {
                this.SetState("OnNomad");
            }
            else
            {
                this.SetState("NotOnNomad");
            }
        }
    }
}
