/*
 * Holds the data for a follow-up scan: a site event header and a list of exceedance points. The
 * constructor creates both empty, so neither is null unless a setter assigns null.
 */
using System.Collections.Generic;

namespace SiteFID_Monitor
{
    /// <summary>
    /// when a follow up scan is performed, this class is used
    /// </summary>
    public class FollowUpScan
    {
        private SiteEventHeader m_SiteEventHeader = null;
        private List<ExceedancePoint> m_ExceedanceList = null;

        public FollowUpScan()
        {
            m_SiteEventHeader = new SiteEventHeader();
            m_ExceedanceList = new List<ExceedancePoint>();
        }

        #region PROPERTIES
        public SiteEventHeader SiteEventHeader
        {
            get { return m_SiteEventHeader; }
            set { m_SiteEventHeader = value; }
        }

        public List<ExceedancePoint> ExceedanceList
        {
            get { return m_ExceedanceList; }
            set { m_ExceedanceList = value; }
        }
        #endregion
    }
}
