/*
 * Handler signature that receives the new login details as LoginEventArgs.
 */
namespace Brimeto.LandSurveyMobile.Common
{
    public delegate void LoginStateHandler(LoginEventArgs newLoginDetails);

}
