/*
 * Builds a "Login" service query that asks the server about a user's credentials for a site and
 * wraps it in a LocalServicesCommand to run.
 */
using System;

namespace Brimeto.LandSurveyMobile.Common
{
    public static class LoginFactory
    {
        public static LocalServicesCommand QueryServer(string username, string password, string sitename)
        {
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Login");
            // The same policy value is written to the query and given to the command, so both
            // agree.
            string contactServer = "Always";
            query["ContactServer"] = contactServer; 
            query["Action"] = "QueryServer";
            query["Username"] = username;
            query["Password"] = password;
            query["Sitename"] = sitename;

            return new LocalServicesCommand(query, contactServer);
        }
    }
}
