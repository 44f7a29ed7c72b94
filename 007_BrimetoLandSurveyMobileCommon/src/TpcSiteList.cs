/*
 * Fetches a user's project list from the login server and packages each outcome in a QueryResult.
 * SiteListCommand.Start sends a listprojects request, turns every returned project into a
 * SiteInfo, and stores the list in its Result property. QueryResult has constructors for a login
 * outcome, a local service query, a site list or a single status string, and every one except the
 * LoginResult constructor first calls SetUp. QueryEventArgs pairs a QueryResult with a Started,
 * Complete or Cancelled state.
 */
using System;
using System.Collections.Generic;
using PreEmptive.Attributes;
using System.Xml;

namespace Brimeto.LandSurveyMobile.Common
{
    [Obfuscation(Exclude = true)]
    public class SiteListCommand : QueryCommand
    {
        public string User { get; private set; }
        public string SerialNo { get; private set; }
        public string Session { get; private set; }
        /// <summary>
        /// Stays null until Start runs, because the constructor does not set it.
        /// </summary>
        public QueryResult Result { get; set; }

        public SiteListCommand(string user, string session, string serial)
        {
            User = user;
            SerialNo = serial;
            Session = session;
        }

        public void Start()
        {
            List<SiteInfo> sl = new List<SiteInfo>();
            // With no connection no request is sent: Result holds only "No Internet" and Sites is
            // an empty list.
            if (!NetworkPerformance.IsInternetConnected)
            {
                Result = new QueryResult("No Internet");
                return;
            }
            // Makes up to two attempts and stops early as soon as one attempt yields at least one
            // project.
            for (int retry = 0; retry < 2; retry++)
            {
                // set up the XMLhttpread
                XmlHttpRequest xmlRequest = new XmlHttpRequest();
                xmlRequest["listprojects"] = "";
                xmlRequest["serialno"] = SerialNo;
                xmlRequest["session"] = Session;

                try
                {
                    // The endpoint is worked out from the user name and appended to the server URL
                    // for "Login".
                    string loginEndPoint = LoginResult.loginEndPoint(User);
                    xmlRequest.DoRequest(SurveyLocalServiceQuery.GetServerUrl("Login") + loginEndPoint);
                    // Reads each login.project element by index, taking its shortname and title;
                    // for example, with three projects i runs from 0 to 2.
                    for (int i = 0; i < xmlRequest.ResponseXml.Count("login.project"); i++)
                    {
                        string shortname = xmlRequest["login.project[].shortname", i];
                        string longname = xmlRequest["login.project[].title", i];
                        sl.Add(new SiteInfo(User, shortname, longname));
                    }
                    // An empty project list falls through to a second attempt rather than ending
                    // the loop.
                    if (sl.Count > 0)
                    {
                        break;
                    }
                }
                catch (System.Net.WebException)
                {
                  // ignore ex
                }
                catch (XmlException)
                {
                    // Discards any projects already read from a response that failed to parse, so
                    // the next attempt starts from an empty list.
                    sl.Clear();
                }
            }
            // Reached after success or after both attempts; in every case the Result string stays
            // empty, because this constructor does not set it.
            Result = new QueryResult(User, SerialNo, Session, sl);

        }

    }
    [Obfuscation(Exclude = true)]
    public class QueryResult
    {
        public string Result { get; private set; }
        public string Session { get;  private set;}
        public string UserName { get; private set; }
        public string SiteName { get; private set; }
        public string ServerName { get; private set; }
        public string LastError { get; private set; }
        public string Password { get; set; }
        public string SerialNo { get; private set; }
        public List<SiteInfo> Sites { get; private set; }
        /// <summary>
        /// Gives every string property an empty value and Sites a new list, so callers see no
        /// nulls.
        /// </summary>
        protected void SetUp()
        {
            Result = string.Empty;
            Session = string.Empty;
            UserName = string.Empty;
            SiteName = string.Empty;
            ServerName = string.Empty;
            LastError = string.Empty;
            Password = string.Empty;
            SerialNo = string.Empty;
            Sites = new List<SiteInfo>();
        }

        public QueryResult()
        {
            SetUp();
        }
        /// <summary>
        /// SetUp is not called here, so SerialNo stays null. LoginState is mapped to a status
        /// string: LoggedIn gives "OK", LoggedInNotAuth "Unauthorized", BadLoginCredentials
        /// "Forbidden", and any other state "Error".
        /// </summary>
        public QueryResult(LoginResult logres)
        {
            Session = logres.SessionId;
            UserName = logres.UserName;
            SiteName = logres.SiteShortName;
            ServerName = logres.Server;
            LastError = logres.Message;
            Password = logres.Password;
            Sites = new List<SiteInfo>();
            switch (logres.LoginState)
            {
                case LoginState.LoggedIn:
                    Result = "OK";
                    break;
                case LoginState.LoggedInNotAuth:
                    Result = "Unauthorized";
                    break;
                case LoginState.BadLoginCredentials:
                    Result = "Forbidden";
                    break;
                default:
                    Result = "Error";
                    break;
            }
        }
        /// <summary>
        /// Copies only the keys whose value is non-null; each missing key leaves the empty default
        /// from SetUp.
        /// </summary>
        public QueryResult(SurveyLocalServiceQuery query, string contactServer)
        {
            SetUp();
            if (query["Result"] != null)
            {
                Result = query["Result"];
            }
            if (query["Session"] != null)
            {
                Session = query["Session"];
            }
            if (query["Username"] != null)
            {
                UserName = query["Username"];
            }
            if (query["Sitename"] != null)
            {
                SiteName = query["Sitename"];
            }
            if (query["ServerToUse"] != null)
            {
                ServerName = query["ServerToUse"];
            }
            if (query["Password"] != null)
            {
                Password = query["Password"];
            }
            if (query["ErrorMessage"] != null)
            {
                LastError = query["ErrorMessage"];
            }
        }
        /// <summary>
        /// Each null argument keeps its SetUp default. The sites list is stored by reference, so
        /// later changes to the caller's list show here.
        /// </summary>
        public QueryResult(string user, string serial, string session, List<SiteInfo> sites)
        {
            SetUp();
            if ((user != null))
            {
                UserName = user;
            }
            if ((serial != null))
            {
                SerialNo = serial;
            }
            if ((session != null))
            {
                Session = session;
            }
            if ((sites != null))
            {
                Sites = sites;
            }
        }

        /// <summary>
        /// Sets only Result, for example "No Internet" or "Unauthorized"; a null argument leaves it
        /// empty.
        /// </summary>
        public QueryResult(string result)
        {
            SetUp();
            if ((result != null))
            {
                Result = result;
            }
        }

        /// <summary>
        /// Built once, with every property empty and Sites an empty list.
        /// </summary>
        public static QueryResult Empty = new QueryResult();
    }

    public class QueryEventArgs : EventArgs
    {
        public enum StateEnum
        {
            Started,
            Complete,
            Cancelled
        }

        public StateEnum State { get; private set; }
        public QueryResult Result { get; private set; }

        public QueryEventArgs(StateEnum state, QueryResult result)
        {
            State = state;
            Result = result;
        }

    }

    [Obfuscation(Exclude = true)]
    public class SiteInfo
    {
        public string UserName { get; set; }
        public string ShortName { get; set; }
        public string LongName { get; set; }
        /// <summary>
        /// Empty defaults, so ToString and ToRegistryString never call a method on a null.
        /// </summary>
        protected void SetUp()
        {
            UserName = string.Empty;
            ShortName = string.Empty;
            LongName = string.Empty;
        }
        public SiteInfo(string user, string shortname, string longname)
        {
            SetUp();
            if ((user != null))
            {
                UserName = user;
            }
            if ((shortname != null))
            {
                ShortName = shortname;
            }
            if ((longname != null))
            {
                LongName = longname;
            }
        }
        /// <summary>
        /// Returns only the short name.
        /// </summary>
        public override string ToString()
        {
            return ShortName.ToString();
        }
        /// <summary>
        /// Joins the three values with tabs; for example, user "u", short name "s1" and long name
        /// "Site One" give "u\ts1\tSite One".
        /// </summary>
        public string ToRegistryString()
        {
            return UserName + "\t" + ShortName.ToString() + "\t" + LongName.ToString();
        }
    }

}
