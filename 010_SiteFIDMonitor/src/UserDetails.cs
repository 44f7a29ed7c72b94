/*
 * Extends LoginResult with a pending-authorisation flag and the user's data root directory, and
 * turns the login outcome into a short status string. The constructors that copy an existing
 * LoginResult work out the root directory from the general survey data path. The parameterless
 * constructor builds an empty result in the not-logged-in state with an empty root.
 */
using System;
using System.Collections.Generic;
using Brimeto.LandSurveyMobile.Common;
using Norlanor;

namespace SiteFID_Monitor
{
    /// <summary>
    /// This class wraps a LoginResult with some extra custom login info
    /// </summary>
    internal class UserDetails:LoginResult
    {
        /// <summary>
        /// set true after successful authentication. Should be false at all other times
        /// </summary>
        public readonly bool AuthInProgress;
        public readonly string UserRootDir = "";
        public UserDetails():base("","","","","","",LoginState.NotLoggedIn,"","")
        {
            UserRootDir = "";    
        }
        
        public UserDetails(LoginResult login ) : base(login)
        {
            UserRootDir = ComputeUserRootDir();
        }
        /// <summary>
        /// AuthInProgress is assigned only here, so the other constructors leave it false.
        /// </summary>
        public UserDetails(LoginResult login, bool authInprogress) : base(login)
        {
            UserRootDir = ComputeUserRootDir();
            AuthInProgress = authInprogress;
        }
        public override string ToString()
        {
            string acum="";

            // A pending authorisation overrides every login state, so the switch below is skipped.
            if (this.AuthInProgress)
            {
                return string.Format("AwaitingAuthorizationForUser:{0}", UserName);
            }

            switch (LoginState)
            {

                case LoginState.NotLoggedIn:
                case LoginState.LoggedOut:
                    return "NotLoggedIn";

                case LoginState.LoggedIn:
                                
                    if (String.IsNullOrEmpty(SiteShortName))
                    {
                        return string.Format("LoggedInAsUserNoSite: {0}", UserName);
                    }
                    else
                    {
                        return string.Format("LoggedInAsUserOnSite:{0},{1}", UserName, SiteShortName);
                    }

                // Both offline states give the same text. These and the failure cases continue to
                // the username suffix below, while the logged-in and not-logged-in cases return
                // directly.
                case LoginState.CouldNotLoginUserFriendly_Offline:
                    acum="Offline";    
                break;

                case LoginState.CouldNotLoginUserFriendly_OfflineFirstTime_Offline:
                    acum="Offline";    
                break;
                    
                case LoginState.LoginFailedIncorrect_LoginCredentials:
                    acum="LoginFailedIncorrectLoginCredentials";    
                break;

                default:
                    // Unlisted states report the result's Message; for example, a message of
                    // timeout yields LoginFailureCoz:timeout.
                    acum = string.Format("LoginFailureCoz:{0}", this.Message);
                    break;
            }

            // The username is appended only when one is set, giving for example Offline
            // (surveyor1).
            if (this.UserName != "")
                acum = acum + " (" + this.UserName + ")";

            return acum;
        }

        //###################################     helper methods
        private string ComputeUserRootDir()
        {
            string GenDataDir=Brimeto.LandSurveyMobile.Common.GeneralSurveyPaths.GeneralSurveyDataDirectory;
            // Removes one trailing slash or backslash, so C:\Data\ becomes C:\Data; a second
            // trailing separator would remain.
            if (GenDataDir.EndsWith("\\") || GenDataDir.EndsWith("/"))
                return GenDataDir.Remove(GenDataDir.Length - 1, 1);
            else
                return GenDataDir; 
        }
    }
}
