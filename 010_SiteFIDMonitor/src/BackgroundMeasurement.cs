/*
 * Extends Measurement with a completion flag and a free-text description. A new instance starts
 * incomplete with an empty description, and both values are plain settable state.
 */
namespace SiteFID_Monitor
{
    public class BackgroundMeasurement : Measurement
    {
        private string m_Desc;
        private bool m_isComplete;

        public BackgroundMeasurement()
        {
            m_isComplete = false;
            m_Desc = string.Empty;
        }

        #region PROPERTIES
        public bool IsComplete
        {
            get { return m_isComplete; }
            set { m_isComplete = value; }
        }

        public string Description
        {
            get { return m_Desc; }
            set { m_Desc = value; }
        }

        #endregion
    }
}
