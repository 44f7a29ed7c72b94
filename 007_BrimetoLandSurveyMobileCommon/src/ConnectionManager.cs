namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// The connection manager's view of the dial-up connections.
    /// </summary>
    public static class ConnectionManager
    {
        /// <summary>
        /// Hangs up the live connection with the given entry name; false when there is none or
        /// the hang-up fails.
        /// </summary>
        public static bool HangupActiveConnection(string connectionName)
        {
            foreach (NativeMethods.RASCONN connection in ActiveInternetConnection.GetAllConnections())
                if (connection.szEntryName == connectionName)
                    return NativeMethods.RasHangUp(connection.hrasconn) == 0;
            return false;
        }
    }
}
