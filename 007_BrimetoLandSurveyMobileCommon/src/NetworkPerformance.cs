namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Whether the internet can be reached; the check is ActiveInternetConnection's.
    /// </summary>
    public static class NetworkPerformance
    {
        public static bool IsInternetConnected
        {
            get { return ActiveInternetConnection.IsConnected(); }
        }
    }
}
