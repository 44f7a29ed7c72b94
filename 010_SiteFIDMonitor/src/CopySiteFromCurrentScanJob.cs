/*
 * Clones the current scan's site into Site and always ends in the Done state.
 */
using System;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class CopySiteFromCurrentScanJob : HeadlessJob
    {
        private Site m_Site;
        public Site Site
        {
            get { return m_Site; }
            set { m_Site = value; }
        }

        public override void Start()
        {
            try
            { 
                // Any exception while reading or cloning is swallowed, leaving Site unchanged.
                this.Site = (Site) FIDService.CurrentScan.SiteEventHeader.Site.Clone(); 
            }
            catch (Exception)
            {
            }
            
            this.SetState("Done");
        }
    }
}
