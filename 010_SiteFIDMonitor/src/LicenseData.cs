namespace SiteFID_Monitor
{
    /// <summary>
    /// What the licence screen shows and takes: the device id, the key entered and whether the
    /// check accepted it.
    /// </summary>
    public class LicenseData
    {
        private string m_PCID = string.Empty;
        private string m_LicenseKey = string.Empty;
        private bool m_LicenseValidated;

        public string PCID
        {
            get { return m_PCID; }
            set { m_PCID = value; }
        }

        public string LicenseKey
        {
            get { return m_LicenseKey; }
            set { m_LicenseKey = value; }
        }

        public bool LicenseValidated
        {
            get { return m_LicenseValidated; }
            set { m_LicenseValidated = value; }
        }
    }
}
