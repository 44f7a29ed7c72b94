using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class CreateSiteTeamJob : HeadlessJob
    {
        private Site m_site;

        public Site Site
        {
            get { return m_site; }
            set { m_site = value; }
        }

        /// <summary>
        /// Builds a new unsaved team on each read; it is not added to the site.
        /// </summary>
        public SiteTeam SiteTeam
        {
            get
            {
                SiteTeam newSiteTeam = new SiteTeam();
                if (this.Site != null && this.Site.SiteTeams.Count > 0)
                {
                    //Get the maximum ID  -- the Section may have been deleted so we have to get the next available - we don't have to worry about skipping a number all is written and erased
                    newSiteTeam.ID = SiteFID_Monitor.SiteTeam.GetNextID(this.Site.SiteTeams).ToString();
                    newSiteTeam.Name = SiteFID_Monitor.SiteTeam.GetNextName(this.Site.SiteTeams);
                }
                else
                {
                    newSiteTeam.ID = "1";
                    newSiteTeam.Name = "Team 1";
                }

                return newSiteTeam;
            }
        }

        /// <summary>
        /// Does no work; the workflow reads SiteTeam for the proposed new team.
        /// </summary>
        public override void Start()
        {
            SetState("Done");
        }
    }
}
