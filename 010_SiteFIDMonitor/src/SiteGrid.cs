/*
 * Describes one grid with its own team, where Clone gives a copy whose team is a separate SiteTeam
 * made by SiteTeam.Clone, or null when the original has none.
 */
using System;

namespace SiteFID_Monitor
{
    /// <summary>
    /// A monitoring grid of a site, scanned by one team.
    /// </summary>
    public class SiteGrid : ICloneable
    {
        private string m_id;
        private SiteTeam m_SiteTeam = new SiteTeam();

        public string ID
        {
            get { return m_id; }
            set { m_id = value; }
        }

        public SiteTeam SiteTeam
        {
            get { return m_SiteTeam; }
            set { m_SiteTeam = value; }
        }

        /// <summary>
        /// Changing the clone's team ID or name leaves the original untouched, because the team is
        /// copied rather than shared.
        /// </summary>
        public object Clone()
        {
            SiteGrid grid = new SiteGrid();
            grid.ID = m_id;
            grid.SiteTeam = m_SiteTeam == null ? null : (SiteTeam)m_SiteTeam.Clone();
            return grid;
        }
    }
}
