/*
 * Headless workflow job that makes a chosen scan the current one and routes the workflow by the
 * scan's event type. Start gives the scan and background offset to FIDService and points
 * FastMapService at the scan's site. It copies that service's coordinate settings into the scan
 * header and, when a map file is loaded, stores it in the saved user settings. It then sets a
 * state named for the event (Init, PointCheck or FollowUp) plus _Integrated or _Instant from the
 * site's UseIntegrated flag.
 */
using System;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class SetIntegratedScanJob:HeadlessJob
    {
        private bool m_FetchMatchingSample=false;
        private IntegratedScan m_scanMaster = null;
        private double m_backgroundPPM=0;

        /// <summary>
        /// Must be set before Start runs, because Start reads its SiteEventHeader without checking
        /// for null.
        /// </summary>
        public IntegratedScan ScanMaster
        {
            get{ return m_scanMaster; }
            set{ m_scanMaster =value; }
        }
        public double BackgroundPPM
        {
            get{ return m_backgroundPPM; }
            set{ m_backgroundPPM=value; }
        }
        public bool FetchMatchingSample
        {
            get{ return m_FetchMatchingSample; }
            set{ m_FetchMatchingSample=value; }
        }
        public override void Start()
        {
            // Later jobs read these static values; for example, the save job exports whatever
            // FIDService.CurrentScan holds at that time.
            FIDService.CurrentScan = m_scanMaster;
            FIDService.BackgroundOffsetPPM = m_backgroundPPM;

            FastMapService.CurrentSite = m_scanMaster.SiteEventHeader.Site;
            // Cache these for this scan
            try
            {
                m_scanMaster.SiteEventHeader.LocalCoordinateSystem = FastMapService.GetCoordinateSystem();
                m_scanMaster.SiteEventHeader.LocalCoordinateZone = FastMapService.GetCoordinateZone();
                m_scanMaster.SiteEventHeader.LocalCoordinateDatum = FastMapService.GetCoordinateDatum();

                // Assume if user specified a site then they also loaded the appropriate map
                if (!string.IsNullOrEmpty(FastMapService.CurrentLoadedMapFileName))
                {
                    UserSettingsService.Settings.SiteGlobalConfig.CoordinateSystem.CoordinateDatFile = new ExternalFileReference(FastMapService.CurrentLoadedMapFileName, "COORDINATE SYSTEM");
                    UserSettingsService.Settings.SiteGlobalConfig.CoordinateSystem.CoordinateUnits = FastMapService.GetCoordinateSystemUnits();
                    UserSettingsService.Save();
                }
            }
            catch (Exception) { }


            // A scan with no site falls back to Init_Integrated. This check runs after the null
            // site has already been given to FastMapService.
            if (m_scanMaster.SiteEventHeader.Site == null)
            {
                SetState("Init_Integrated");
                return;
            }
            if (m_scanMaster.SiteEventHeader.Event.ToLower() == "init")
            {
                if (m_scanMaster.SiteEventHeader.Site.UseIntegrated)
                    SetState("Init_Integrated");
                else
                    SetState("Init_Instant");
            }
            else
            {
                if (m_scanMaster.SiteEventHeader.Event.ToLower() == "pc")
                {
                    if (m_scanMaster.SiteEventHeader.Site.UseIntegrated)
                        SetState("PointCheck_Integrated");
                    else
                        SetState("PointCheck_Instant");
                }
                else
                {
                    // Any event other than init or pc, such as month or 1-10d, is treated as a
                    // follow-up.
                    if (m_scanMaster.SiteEventHeader.Site.UseIntegrated)
                        SetState("FollowUp_Integrated");
                    else
                        SetState("FollowUp_Instant");
                }
            }
        }
    }
}
