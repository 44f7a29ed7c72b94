/*
 * Outcomes of a login attempt, each numbered explicitly, so reordering the members keeps their
 * values.
 */
using PreEmptive.Dotfuscator.ObfuscationAttributes;

namespace Brimeto.LandSurveyMobile.Common
{
    [Obfuscation(Exclude = true)]
    public enum LoginState
    {
        LoggedOut = 0,
        LoggedInNotAuth = 1,
        LoggedIn = 2,
        BadLoginCredentials = 3,
        BadSite = 4,
        Cancelled = 5,
        ServiceUnavailable = 6,
        NoConnection = 7,
        ServiceError = 8,
        BadRequest = 9,
        Unknown = 10,
        NoResponseFromTCC = 11,
        NotLoggedIn = 12,
        CouldNotLoginUserFriendly_Offline = 13,
        CouldNotLoginUserFriendly_OfflineFirstTime_Offline = 14,
        /// <summary>
        /// This is an alias with the same value, 3, as BadLoginCredentials, so the two compare
        /// equal and ToString may give either name.
        /// </summary>
        LoginFailedIncorrect_LoginCredentials = BadLoginCredentials
    }
}
