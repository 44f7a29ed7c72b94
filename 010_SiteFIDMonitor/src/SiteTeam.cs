using System;
using System.Collections.Generic;

namespace SiteFID_Monitor
{
    /// <summary>
    /// A team (section) of a site; grids belong to one. Teams are equal when their ID and name are.
    /// A new team has no ID or name until one is given.
    /// </summary>
    public class SiteTeam : ICloneable
    {
        private string m_id;
        private string m_name;

        public string ID
        {
            get { return m_id; }
            set { m_id = value; }
        }

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        /// <summary>One more than the highest numeric ID in the list, 1 for an empty list.</summary>
        public static int GetNextID(List<SiteTeam> teams)
        {
            int highest = 0;
            foreach (SiteTeam team in teams)
            {
                int id;
                if (int.TryParse(team.ID, out id) && id > highest)
                {
                    highest = id;
                }
            }
            return highest + 1;
        }

        /// <summary>The first "Team n" name, counting from 1, that no team in the list has.</summary>
        public static string GetNextName(List<SiteTeam> teams)
        {
            for (int n = 1; ; n++)
            {
                string name = "Team " + n;
                if (!teams.Exists(t => name.Equals(t.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    return name;
                }
            }
        }

        public object Clone()
        {
            SiteTeam team = new SiteTeam();
            team.ID = m_id;
            team.Name = m_name;
            return team;
        }

        public override bool Equals(object obj)
        {
            SiteTeam team = obj as SiteTeam;
            return team != null && string.Equals(team.ID, m_id) && string.Equals(team.Name, m_name);
        }

        public override int GetHashCode()
        {
            return (m_id ?? string.Empty).GetHashCode() ^ (m_name ?? string.Empty).GetHashCode();
        }
    }
}
