using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class NewSiteEventHeaderJob : HeadlessJob
    {
        private SiteEventHeader m_siteEventHeader;

        public SiteEventHeader SiteEventHeader
        {
            get { return m_siteEventHeader; }
        }

        /// <summary>
        /// Each run replaces the header with a new instance, so callers reading SiteEventHeader get
        /// a fresh object after every Start. It opens on the last used site (found by its ID),
        /// event and grid (with the grid's team).
        /// </summary>
        public override void Start()
        {
            m_siteEventHeader = new SiteEventHeader();
            UserSettings last = UserSettingsService.Settings;
            m_siteEventHeader.Site = SiteEventService.SiteList.Find(s => s.ID == last.LastUsedSiteID);
            if (m_siteEventHeader.Site != null)
            {
                m_siteEventHeader.Event = last.LastUsedSiteEvent;
                m_siteEventHeader.SiteGrid = m_siteEventHeader.Site.SiteGrids.Find(g => g.ID == last.LastUsedSiteGrid) ?? m_siteEventHeader.SiteGrid;
            }
            SetState("Done");

        }
    }
}
