/*
 * Creates the command that fetches a user's site list from session and serial details.
 */
namespace Brimeto.LandSurveyMobile.Common
{
    public static class SiteQueryFactory
    {
        public static SiteListCommand QuerySiteList(string user, string session, string serial)
        {
            return new SiteListCommand(user, session, serial);
        }
 
    }
}
