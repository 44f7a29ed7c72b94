using System;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Holds one sign-in outcome; all fields are readonly, so a changed login means building a new
    /// instance (the copy constructor helps with that).
    /// </summary>
    public class LoginResult
    {
        /// <summary>
        /// login name of the user
        /// </summary>
        public readonly string UserName;
        /// <summary>
        /// user's password
        /// </summary>
        public readonly string Password;
        /// <summary>
        /// the name or ip address of the server
        /// </summary>
        public readonly string TccServer;
        /// <summary>
        /// the name of the login site 
        /// </summary>
        public readonly string SiteShortName;
        /// <summary>
        /// the current valid session's unique identifier
        /// </summary>
        public readonly string SessionId;
        /// <summary>
        /// the ip address of /dotnet/.
        /// </summary>
        public readonly string Server;
        /// <summary>
        /// the summary result of the login - success, or the type of failure
        /// </summary>
        public readonly LoginState LoginState;
        /// <summary>
        /// more details of the login failure
        /// </summary>
        public readonly string Message;
        /// <summary>
        /// Update frequency of  the NTRIP agent.
        /// </summary>
        public readonly string LocationUpdateInterval;

        /// <summary>
        /// Create a login result
        /// </summary>
        /// <param name="userName">name of the logged in user</param>
        /// <param name="password">password of the logged in user</param>
        /// <param name="tccServer">name of the server that the user is logged in to</param>
        /// <param name="siteShortName">name of the site in use</param>
        /// <param name="sessionId">session ID of the login session</param>
        /// <param name="server">Address of the dotnet.asmx proxy</param>
        /// <param name="loginState">state of the login result</param>
        /// <param name="message">message associated with the login result</param>
        /// <param name="locationUpdateInterval">Update frequency of position relayed to the NTRIP agent (ms)</param>
        public LoginResult(string userName, string password, string tccServer, string siteShortName,
            string sessionId, string server, LoginState loginState, string message, string locationUpdateInterval)
        {
            this.UserName = userName;
            this.Password = password;
            this.TccServer = tccServer;
            this.SiteShortName = siteShortName;
            this.SessionId = sessionId;
            this.Server = server;
            this.LoginState = loginState;
            this.Message = message;
            this.LocationUpdateInterval = locationUpdateInterval;
        }

        /// <summary>
        /// Create a login result
        /// </summary>
        /// <param name="attribs">from the IPC message</param>
        public LoginResult(AttributeList attribs)
        {
            this.UserName = attribs["Username"];
            this.Password = attribs["Password"];
            this.TccServer = attribs["TccServer"];
            this.SiteShortName = attribs["Sitename"];
            this.SessionId = attribs["Session"];
            this.Server = attribs["server"];
            this.Message = attribs["message"];
            // Enum.Parse is case-sensitive here and throws if "loginstate" is missing or not a
            // LoginState name; the indexer throws KeyNotFoundException for any missing key above.
            this.LoginState = (LoginState)Enum.Parse(this.LoginState.GetType(), attribs["loginstate"], false);
            this.LocationUpdateInterval = attribs["locationUpdateInterval"];
        }

        /// <summary>
        /// Create a login result.
        /// </summary>
        /// <param name="query">from the URI's query string parameters.</param>
        internal LoginResult(SurveyLocalServiceQuery query)
        {
            this.UserName = query["Username"];
            this.Password = query["Password"];
            this.TccServer = query["TccServer"];
            this.SiteShortName = query["Sitename"];
            this.Server = query["server"];
            // Same case-sensitive parse as the attribute-list constructor, so the value written by
            // AddToQuery round-trips through LoginState.ToString().
            this.LoginState = (LoginState)Enum.Parse(this.LoginState.GetType(), query["loginstate"], false);
            this.Message = query["message"];
            this.SessionId = query["Session"];
            this.LocationUpdateInterval = query["locationUpdateInterval"];
        }

        /// <summary>
        /// Create a login result
        /// </summary>
        /// <param name="login">from the IPC message</param>
        public LoginResult(LoginResult login)
        {
            this.UserName = login.UserName;
            this.Password = login.Password;
            this.TccServer = login.TccServer;
            this.SiteShortName = login.SiteShortName;
            this.SessionId = login.SessionId;
            this.Server = login.Server;
            this.LoginState = login.LoginState;
            this.Message = login.Message;
            this.LocationUpdateInterval = login.LocationUpdateInterval;
        }

        /// <summary>
        /// Construct an uninitialized logon result (e.g. for a failed login).
        /// </summary>
        /// <param name="state">result code of logon</param>
        /// <param name="message">message text of logon result</param>
        public LoginResult(LoginState state, string message)
        {
            // Every field except state and message is set to empty rather than null, so formatting
            // and splitting the username do not meet null.
            this.UserName = string.Empty;
            this.Password = string.Empty;
            this.TccServer = string.Empty;
            this.SiteShortName = string.Empty;
            this.SessionId = string.Empty;
            this.Server = string.Empty;
            this.LoginState = state;
            this.Message = message;
            this.LocationUpdateInterval = string.Empty;
        }

        /// <summary>
        /// Append the present login settings to the query string.
        /// </summary>
        /// <param name="query">the query with which to update the current login settings</param>
        internal void AddToQuery(SurveyLocalServiceQuery query)
        {
            query["Username"] = this.UserName;
            query["Password"] = this.Password;
            query["TccServer"] = this.TccServer;
            query["Sitename"] = this.SiteShortName;
            // A null session is sent as an empty string; the other fields are passed through as
            // they are.
            query["Session"] = this.SessionId == null ? "" : this.SessionId;
            query["server"] = this.Server;
            query["message"] = this.Message;
            query["loginstate"] = this.LoginState.ToString();
            query["locationUpdateInterval"] = this.LocationUpdateInterval;
        }

        /// <summary>
        /// Provide the login result as a set of string attributes.
        /// </summary>
        /// <returns>the attribute list</returns>
        public AttributeList ToAttributes()
        {
            AttributeList attribs = new AttributeList();

            // for unqualified usernames, we need to add "." + site name for site-specific authentication in PSImportProxy
            string userNameOnly = string.Empty;
            string organisation = string.Empty; // not used here
            SplitFullyQualifiedUsername(this.UserName, out userNameOnly, out organisation);

            attribs["Username"] = this.UserName;
            attribs["UserNameOnly"] = userNameOnly;
            attribs["Password"] = this.Password;
            attribs["TccServer"] = this.TccServer;
            attribs["Sitename"] = this.SiteShortName;
            // Both null and empty sessions become "" so the attribute is always present for
            // readers that index it directly.
            attribs["Session"] = string.IsNullOrEmpty(this.SessionId) ? "" : this.SessionId;
            attribs["server"] = this.Server;
            attribs["message"] = this.Message;
            attribs["loginstate"] = this.LoginState.ToString();
            attribs["locationUpdateInterval"] = this.LocationUpdateInterval;
            return attribs;
        }

        /// <summary>
        /// Returns a human-readable result of this login result. No parsing can be performed on this string.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return string.Format("User <{0}>, TccServer <{1}>, Site <{2}>, Result <{3}>",
                this.UserName, this.TccServer, this.SiteShortName, this.LoginState);
        }

        /// <summary>
        /// having udpated this, it might be useful to have the login
        /// classify itself as being one of several relevant categories
        /// - for which the Brimeto.LandSurveyMobile.Common.LoginResultIsValid() function would then
        /// return false
        /// </summary>
        public bool IsLoggedIn
        {
            // LoggedInNotAuth also counts as logged in; every other state does not.
            get { return LoginState == Common.LoginState.LoggedIn || LoginState == Common.LoginState.LoggedInNotAuth; }
        }

        public static string MakeFullyQualifiedUsername(string username, string organization)
        {
            // If username is null this Trim throws; a missing organisation yields just the trimmed
            // username, e.g. ("bob ", "") gives "bob".
            if (string.IsNullOrEmpty(username) || string.IsNullOrEmpty(organization))
            {
                return username.Trim();
            }
            // Example: (" bob", "acme ") gives "bob.acme".
            return string.Format("{0}.{1}", username.Trim(), organization.Trim());
        }

        public static void SplitFullyQualifiedUsername(string fullyQualifiedUserName, out string username, out string organisation)
        {
            // Splits on every dot, so "a.b.c" yields username "a" and organisation "b"; anything
            // after the second dot is dropped.
            string[] splitname = fullyQualifiedUserName.Split('.');
            username = splitname[0].Trim();
            organisation = string.Empty;
            if (splitname.Length > 1)
            {
                organisation = splitname[1].Trim();
            }
        }

        public static bool IsFullyQualifiedUsername(string username)
        {
            // Any dot makes the name count as qualified, including a trailing one such as "bob.".
            string[] splitname = username.Split('.');
            return splitname.Length > 1;
        }

        public static string loginEndPoint(string username)
        {
           // The endpoint choice follows IsFullyQualifiedUsername, so the same dot rule decides
           // both.
           return IsFullyQualifiedUsername(username) ? "login4.php" : "login2.php";
        }
    }

    public class AuthenticationEventArgs : EventArgs
    {
        public readonly LoginResult LoginResult;

        public AuthenticationEventArgs(LoginResult loginResult)
        {
            this.LoginResult = loginResult;
        }
    }    
}
