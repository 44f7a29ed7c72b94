namespace SiteFID_Monitor
{
    /// <summary>
    /// Tells listeners that the signed-in user has changed.
    /// </summary>
    internal static class LocalEnvironment
    {
        internal delegate void LoginEventHandler(UserDetails newUser);

        internal static event LoginEventHandler LoginChange;
    }
}
