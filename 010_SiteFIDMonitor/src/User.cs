namespace SiteFID_Monitor
{
    /// <summary>
    /// An operator. A login gives only a user name, so it stands as both the first and last name,
    /// as the operator fields are filled.
    /// </summary>
    public class User
    {
        private string m_NameFirst;
        private string m_NameLast;

        public User()
        {
        }

        public User(string userName)
        {
            m_NameFirst = userName;
            m_NameLast = userName;
        }

        public string NameFirst
        {
            get { return m_NameFirst; }
            set { m_NameFirst = value; }
        }

        public string NameLast
        {
            get { return m_NameLast; }
            set { m_NameLast = value; }
        }
    }
}
