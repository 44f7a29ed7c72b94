/*
 * Immutable login credentials and target that convert to and from two key/value forms:
 * SurveyLocalServiceQuery keys and AttributeList attributes. Both forms use the same four names:
 * Username, Password, TccServer and Sitename. A request built from one form and written to the
 * other keeps all four values. ToString leaves out the password, and LoginAuthenticator logs its
 * output.
 */
namespace Brimeto.LandSurveyMobile.Common
{
  public class LoginRequest
  {
    public readonly string UserName;
    public readonly string Password;
    public readonly string TccServer;
    public readonly string SiteShortName;

    public LoginRequest(string userName, string password, string tccServer, string siteShortName)
    {
      this.UserName = userName;
      this.Password = password;
      this.TccServer = tccServer;
      this.SiteShortName = siteShortName;
    }

    /// <summary>
    /// Key names must match those in AddToQuery for a round trip through a query to keep every
    /// field.
    /// </summary>
    internal LoginRequest(SurveyLocalServiceQuery query)
    {
      this.UserName = query["Username"];
      this.Password = query["Password"];
      this.TccServer = query["TccServer"];
      this.SiteShortName = query["Sitename"];
    }
    internal void AddToQuery(SurveyLocalServiceQuery query)
    {
      query["Username"] = this.UserName;
      query["Password"] = this.Password;
      query["TccServer"] = this.TccServer;
      query["Sitename"] = this.SiteShortName;
    }

    public LoginRequest(AttributeList xmlAttributes)
    {
      this.UserName = xmlAttributes["Username"];
      this.Password = xmlAttributes["Password"];
      this.TccServer = xmlAttributes["TccServer"];
      this.SiteShortName = xmlAttributes["Sitename"];
    }
    public AttributeList ToAttributes()
    {
      AttributeList ret = new AttributeList();
      ret["Username"] = UserName;
      ret["Password"] = Password;
      ret["TccServer"] = TccServer;
      ret["Sitename"] = SiteShortName;
      return ret;
    }
    public override string ToString()
    {
      return string.Format("User <{0}>, TccServer <{1}>, Site <{2}>",
        UserName, 
        TccServer,
        SiteShortName);
    }
  }
}
