using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The site list's edits that SiteEventService offers and no other job reaches, by Action:
    /// "New" makes a new site (the next ID and the "All" team); "Copy" makes Site a copy of
    /// OriginalSite to edit, which ReplaceSiteJob puts in its place; "Add" adds Site to the site
    /// list (sites.xml); "AddGrid" adds a grid with the next number, scanned by the site's newest
    /// team; "AddTeam" adds SiteTeam (from CreateSiteTeamJob) to the site; "AddMap" adds the
    /// map layer SiteMap (from CreateMapLayerJob) to the site.
    /// </summary>
    public class SiteEditJob : HeadlessJob
    {
        public string Action { get; set; }
        public Site Site { get; set; }
        public Site OriginalSite { get; set; }
        public SiteTeam SiteTeam { get; set; }
        public SiteMap SiteMap { get; set; }

        public override void Start()
        {
            switch (Action)
            {
                case "New":
                    Site = SiteEventService.CreateSite();
                    break;
                case "Copy":
                    Site = (Site)OriginalSite.Clone();
                    break;
                case "Add":
                    SiteEventService.AddSite(Site);
                    break;
                case "AddGrid":
                    SiteGrid grid = new SiteGrid();
                    grid.ID = (Site.SiteGrids.Count + 1).ToString();
                    while (Site.SiteGrids.Exists(g => g.ID == grid.ID))
                        grid.ID = (int.Parse(grid.ID) + 1).ToString();
                    if (Site.SiteTeams.Count > 0)
                        grid.SiteTeam = (SiteTeam)Site.SiteTeams[Site.SiteTeams.Count - 1].Clone();
                    Site.SiteGrids.Add(grid);
                    break;
                case "AddTeam":
                    Site.SiteTeams.Add(SiteTeam);
                    break;
                case "AddMap":
                    Site.SiteMaps.Add(SiteMap);
                    break;
            }
            SetState("Done");
        }
    }
}
