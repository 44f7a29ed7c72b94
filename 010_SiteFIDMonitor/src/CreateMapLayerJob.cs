using Norlanor.Workflow.Machine;
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using LandSurveyMobile.Common.Loggable;
using LandSurveyMobile.Common;
using Norlanor;
using Brimeto.BELLENO.Mobile.MapView;
using Brimeto.BELLENO.Mobile.MapView.Controls;
using Brimeto.BELLENO.Mobile.MapView.Layers;
using InTheHand.Net.Bluetooth;
using ENG.GPS.WM;
using Brimeto.PocketFTS.Sensor;
using LandSurveyMobile.Common.Specialised;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Does no work when started.
    /// </summary>
    public class CreateMapLayerJob : HeadlessJob
    {
        /// <summary>
        /// Each read builds a new SiteMap, so two reads never return the same instance.
        /// </summary>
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
