/*
 * Compares the edited Site's maps with OriginalSite's by file name, ignoring case. When a matching
 * map's IsActive flag differs, it saves the edited Site through
 * SiteEventService.ReplaceSiteIfExists. Every path, including any exception such as a null site,
 * ends in the state "Done".
 */
using System;
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class MapView_Preview_UpdateSiteMapLayersJob : HeadlessJob
    {
        private Site m_Site;
        private Site m_OriginalSite;

        public Site Site
        {
            get { return m_Site; }
            set { m_Site = value; }
        }
        public Site OriginalSite
        {
            get { return m_OriginalSite; }
            set { m_OriginalSite = value; }
        }

        public override void Start()
        {
            try
            {
                foreach (SiteMap originalSiteMapView in this.OriginalSite.SiteMaps)
                {
                    foreach (SiteMap candidateSiteMapView in this.Site.SiteMaps)
                    {
                        if (candidateSiteMapView.FileName.Equals(originalSiteMapView.FileName, StringComparison.CurrentCultureIgnoreCase))
                        {
                            // On an unchanged match, break leaves only the inner loop, so the
                            // search moves on to the next original map. The first changed flag
                            // triggers one save and returns.
                            if (candidateSiteMapView.IsActive == originalSiteMapView.IsActive) 
                                break;
                            SaveUpdatedSiteMapLayerDetails();
                            this.SetState("Done");
                            return;
                        }
                    }
                }
            }
            catch (Exception) { };
            this.SetState("Done");
        }
        public void SaveUpdatedSiteMapLayerDetails()
        {
            // Replaces the stored site that has the same ID, if there is one; otherwise nothing is
            // written.
            if (this.Site != null)
            {
                SiteEventService.ReplaceSiteIfExists(this.Site);
            }
        }
    }
}
