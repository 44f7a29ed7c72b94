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
        /// a fresh object after every Start.
        /// </summary>
        public override void Start()
        {
            m_siteEventHeader = new SiteEventHeader();
            SetState("Done");

        }
    }
}
