using System.Collections.Generic;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Configuration shared by every site, kept in UserSettings.xml: the coordinate system, the
    /// last user and the measured attributes.
    /// </summary>
    public class SiteGlobalConfig
    {
        private CoordinateSystem m_CoordinateSystem = new CoordinateSystem();
        private User m_LastUser;
        private List<MeasuredAttribute> m_MeasuredAttributes = new List<MeasuredAttribute>();

        public CoordinateSystem CoordinateSystem
        {
            get { return m_CoordinateSystem; }
            set { m_CoordinateSystem = value; }
        }

        public User LastUser
        {
            get { return m_LastUser; }
            set { m_LastUser = value; }
        }

        public List<MeasuredAttribute> MeasuredAttributes
        {
            get { return m_MeasuredAttributes; }
            set { m_MeasuredAttributes = value; }
        }
    }
}
