/*
 * Checks whether any site map on the current scan's site differs in IsActive from the same-named
 * map on Site, and if so saves the current site through SiteEventService; the job always ends
 * Done.
 */
using System;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class UpdateSiteMapLayersJob : HeadlessJob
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
                // A null Site or missing scan data throws, is swallowed, and nothing is saved.
                foreach (SiteMap sm in FIDService.CurrentScan.SiteEventHeader.Site.SiteMaps)
                {
                    foreach (SiteMap siteMap in this.Site.SiteMaps)
                    {
                        if (siteMap.FileName.Equals(sm.FileName, StringComparison.CurrentCultureIgnoreCase))
                        {
                            // Equal flags end the inner search, so only the first map with the
                            // same name is compared.
                            if (siteMap.IsActive == sm.IsActive)
                                break;
                            else
                            {
                                // One differing flag is enough, so the job saves once and returns.
                                SaveUpdatedSiteMapLayerDetails();
                                this.SetState("Done");
                                return;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            
            this.SetState("Done");
        }

        public void SaveUpdatedSiteMapLayerDetails()
        {
            if (FIDService.CurrentScan.SiteEventHeader.Site != null)
            {
                SiteEventService.ReplaceSiteIfExists(FIDService.CurrentScan.SiteEventHeader.Site);
            }
        }
    }
}
