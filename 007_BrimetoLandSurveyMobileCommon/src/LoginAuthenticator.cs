/*
 * Runs one login attempt and reports its outcome through the AuthenticationHandler given at
 * construction. The constructor splits the user name into UserName and Organisation and picks the
 * endpoint. Authenticate then makes sure there is an internet connection, refreshes the login
 * server URL with a "where" request to the server stored in the registry, and posts the
 * credentials to that URL. Failures at each step, and exceptions, are also reported through the
 * handler. Registry values for the login server and the organisation are updated as replies
 * arrive, and LoginStateToString turns a result into display text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Net;
using Microsoft.Win32;
using System.Globalization;
using System.Xml;

namespace Brimeto.LandSurveyMobile.Common
{
  // This class is invoked on a dedicated thread and manages an asynchronous outgoing Login request.
  // It requests the login server url from the "where" endpoint, and then sends the login request and 
  // calls the result handler before dying. 
  public class LoginAuthenticator
  {
    LoginRequest request;
    AuthenticationHandler resultHandler;

    readonly string serverKey = @"HKEY_LOCAL_MACHINE\Software\Brimeto Mobile\Servers";
    readonly string orgKey = @"HKEY_LOCAL_MACHINE\Software\Brimeto Mobile\Activation";
    /// <summary>
    /// Default endpoint; the constructor replaces it with LoginResult.loginEndPoint for the
    /// requested user name.
    /// </summary>
    string loginEndPoint = "login2.php";

    /// <summary>
    /// Source of every localized message; the instance is read once, when the object is created.
    /// </summary>
    TranslationManagerBase x = TranslationManagerBase.ApplicationTranslationManager;
    string UserName = string.Empty;
    string Organisation = string.Empty;
    string serialno = string.Empty;
    string LoginServerUrl = String.Empty;
    /// <summary>
    /// LinearTime millisecond deadline before which a cached LoginServerUrl is reused; 0 forces the
    /// next RefreshLoginServerUrl to query again.
    /// </summary>
    long nextUrlWhereCall = 0;

    public LoginAuthenticator(LoginRequest details, AuthenticationHandler resultHandler)
    {
      this.request = details;
      this.resultHandler = resultHandler;
      // The serial number is read once here, and both the "where" request and the login request
      // send it.
      this.serialno = MobileDeviceProperties.SerialNumber;
      ProcessFullyQualifiedUsername();
    }
    /// <summary>
    /// The object parameter matches a WaitCallback or ParameterizedThreadStart signature and is not
    /// read. An aborted thread is reported as Cancelled (the abort still propagates after the
    /// catch); any other exception is reported as ServiceError with its message.
    /// </summary>
    public void Authenticate(object unused)
    {
      try
      {
        QueryLoginService();
      }
      catch (ThreadAbortException)
      {
        this.resultHandler(this, new AuthenticationEventArgs(new LoginResult(LoginState.Cancelled, x.NotLoggedIn)));
      }
      catch (Exception e)
      {
        this.resultHandler(this, new AuthenticationEventArgs(new LoginResult(LoginState.ServiceError, e.Message)));
      }
    }
    /// <summary>
    /// LoggedOut, Cancelled and LoggedIn return at once. Other states get " (name)" appended when
    /// UserName is not "". For example, BadLoginCredentials for user bob gives the credentials
    /// message followed by " (bob)".
    /// </summary>
    public string LoginStateToString(LoginResult result)
    {
      String text = "";
      switch (result.LoginState)
      {
        case LoginState.BadLoginCredentials:
          text = x.LoginFailedIncorrectLoginCredentials;
          break;

        case LoginState.LoggedOut:
        case LoginState.Cancelled:
          return x.NotLoggedIn;

        case LoginState.NoConnection:
        case LoginState.LoggedInNotAuth:
          text = x.Offline;
          break;

        case LoginState.LoggedIn:
          if (String.IsNullOrEmpty(result.SiteShortName))
            return String.Format(x.LoggedInAsUserNoSite, result.UserName);
          return String.Format(x.LoggedInAsUserOnSite, result.UserName, result.SiteShortName);

        case LoginState.BadRequest:
        default:
          text = String.Format(x.LoginFailureCoz, result.Message);
          break;
      }
      if (result.UserName != "")
      {
        text += " (" + result.UserName + ")";
      }
      return text;
    }

    /// <summary>
    /// Steps run in order: connection, server URL, then authentication. A failing step notifies the
    /// caller and returns, so later steps never run without an earlier one succeeding.
    /// </summary>
    private void QueryLoginService()
    {
      LoggingClient.Log(Severity.Information, "Login service request: " + this.request.ToString());
      if (!ConnectToInternet())
      {
        LoggingClient.Log(Severity.Warning, "Login failed - no internet connection.");
        NotifyCaller(LoginState.NoConnection, "", x.LoginFailedInternet);
        return;
      }

      string failureReason;
      failureReason = RefreshLoginServerUrl();
      // Any non-empty reason fails, even when a URL is known; the device date check is one
      // example.
      if (!String.IsNullOrEmpty(failureReason) || String.IsNullOrEmpty(LoginServerUrl))
      {
        NotifyCaller(LoginState.NoResponseFromTCC, LoginServerUrl, x.LoginFailureCoz, failureReason);
        return;
      }

      AuthenticationEventArgs args = QueryAuthenticationService();

      LoggingClient.Log(Severity.Information, "Login authentication for user <{0}> : {1} {2} {3}", args.LoginResult.UserName, args.LoginResult.TccServer, args.LoginResult.LoginState, args.LoginResult.Message);
      this.resultHandler(this, args);
    }

    /// <summary>
    /// Returns true at once when already connected. Tablets and desktops are never dialled and get
    /// false. Other devices enable Bluetooth, and on the listed models the phone, for the last used
    /// connection. TCU models with RAS phonebook entries then dial it, with a limit of 60 passed to
    /// the wait, and return false if that throws.
    /// </summary>
    private bool ConnectToInternet()
    {
      if (!NetworkPerformance.IsInternetConnected)
      {
        if (MobileDeviceProperties.IsTabletDevice ||
            MobileDeviceProperties.DeviceModel == DeviceModel.Desktop)
          return false;

        ActiveInternetConnection ic = new ActiveInternetConnection();

        String connName = ic.GetLastUsedConnectionName();
        ic.EnableBluetoothIfNeeded(connName);
        if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 || MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer
           || MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G || MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
        {
          ic.EnablePhoneIfNeeded(connName);
        }

        if (MobileDeviceProperties.IsTCUModel)
        {
          try
          {
            int num = ic.GetNumberOfRASBookEntries();
            if (num > 0)
            {
              ic.EstablishConnectionUsingRNAappSyncAndWait(connName, 60);
            }
          }
          catch (InternetConnectionException ex)
          {
            LoggingClient.Log(Severity.Error, "Failed internet connection: " + ex.Message);
            return false;
          }
        }
      }
      return true;
    }
    /// <summary>
    /// Builds a failure result from the request's own fields, with an empty session and the given
    /// server. message is used as a format string with messageArgs, so any braces in it must be
    /// placeholders.
    /// </summary>
    private void NotifyCaller(LoginState result, string server, string message, params object[] messageArgs)
    {
      LoginResult r = new LoginResult(request.UserName, request.Password, request.TccServer, request.SiteShortName, "", server, result, string.Format(message, messageArgs), "");
      this.resultHandler(this, new AuthenticationEventArgs(r));
    }

    /// <summary>
    /// Returns "" on success or a localized reason. The deadline is advanced before the request,
    /// but the early return also needs a non-empty LoginServerUrl. Clearing the URL, or zeroing the
    /// deadline, therefore forces a fresh query within the one-hour (1000 * 3600 ms) window.
    /// </summary>
    private string RefreshLoginServerUrl()
    {
      string ret = "";
      if (!String.IsNullOrEmpty(LoginServerUrl) && (LinearTime.Milliseconds < nextUrlWhereCall))
      {
        return ret;
      }
      nextUrlWhereCall = LinearTime.Milliseconds + (1000 * 3600);
      // The stored Login value is the base URL for the "where" query; below it is overwritten with
      // the server that the query returns.
      string TccServer = (string)Registry.GetValue(serverKey, "Login", "");
      string lastOrg = (string)Registry.GetValue(orgKey, "LastLoggedInOrganisation", "");
      XmlHttpRequest xhr = new XmlHttpRequest();
      xhr["where"] = null;
      xhr["serialno"] = serialno;
      if (LoginResult.IsFullyQualifiedUsername(request.UserName))
        xhr["org"] = Organisation;
      try
      {
        string loginServer;
        string org;
        string serverTime;
        string useThisLoginServerUrl = TccServer;
        try
        {
          xhr.DoRequest(useThisLoginServerUrl, loginEndPoint);
        }
        catch (WebException we)
        {
          LoggingClient.Log(Severity.Error, "The 'where' request failed on url: " + xhr.RequestUri + ", " + we.Message);
          // A transport failure returns the exception message as the reason and keeps any cached
          // URL.
          return we.Message;
        }
        org = null;
        loginServer = null;
        serverTime = null;
        // A missing element stops the reads at that point. Values not yet read stay null and are
        // handled by the checks below.
        try
        {
          org = xhr["where.organisation"];
          loginServer = xhr["where.login_server"];
          serverTime = xhr["where.server_time"];
        }
        catch (KeyNotFoundException e)
        {
          LoggingClient.Log(Severity.Error, "Element in 'where' response from url: {0} missing - {1}", xhr.RequestUri, e.Message);
        }

        // Later checks can overwrite ret, so the last failing check decides which reason is
        // returned.
        if (string.IsNullOrEmpty(loginServer))
        {
          LoggingClient.Log(Severity.Error, "The 'where' request returned no login server.");
          ret = x.UnableToDetermineWhichLoginServerToUse;
        }
        else if (loginServer != LoginServerUrl)
        {
          LoginServerUrl = loginServer;
          // Persisting the new URL makes it the "where" base for later runs.
          Registry.SetValue(serverKey, "Login", LoginServerUrl);
          LoggingClient.Log(Severity.Information, "Login server URL updated by 'where' to " + LoginServerUrl);
        }

        if (string.IsNullOrEmpty(org))
        {
          LoggingClient.Log(Severity.Warning, "The 'where' request returned no organisation.");
          ret = x.UnableToDetermineOrganisation;
        }
        else if (org != lastOrg)
        {
          Registry.SetValue(orgKey, "LastLoggedInOrganisation", org);
          LoggingClient.Log(Severity.Information, "Login organisation updated by 'where' to <{0}>", org);
        }
        // On non-CE devices, an organisation of "No Organisation" reports DeviceNotRegistered and
        // skips the clock check.
        if (!MobileDeviceProperties.IsCEDevice && (org == "No Organisation"))
        {
          ret = x.DeviceNotRegistered;
          LoggingClient.Log(Severity.Information, "Login organisation is 'No Organisation'.");
        }
        else
          if (serverTime != null)
        {
          // Server time is parsed with the invariant culture and compared with device UTC. A gap
          // of 2.5 days either way fails, while 1.9 days passes. A failure also zeroes the
          // deadline, so the next attempt asks again.
          DateTime dt = System.DateTime.Parse(serverTime, CultureInfo.InvariantCulture);
          TimeSpan ts = dt - System.DateTime.Now.ToUniversalTime();
          if (Math.Abs(ts.TotalDays) > 2)
          {
            ret = x.TheDateIsSetIncorrectlyOnThisDevice;
            nextUrlWhereCall = 0;
          }
        }
      }
      catch (Exception e)
      {
        // Any other failure, such as an unparsable server time, clears the cached URL so that the
        // next call queries again.
        LoggingClient.Log(Severity.Error, "Login URL retrieval exception: {0}", e.ToString());
        LoginServerUrl = "";
        ret = x.UnableToDetermineServerURL;
      }
      return ret;
    }
    /// <summary>
    /// Returns a LoggedOut result with blank fields, without any network call, when the serial
    /// number, user name or password is empty.
    /// </summary>
    private AuthenticationEventArgs QueryAuthenticationService()
    {
      LoginState result = LoginState.ServiceError;
      string failureReason = "";
      LoginResult r = null;

      if ((String.IsNullOrEmpty(this.serialno) || String.IsNullOrEmpty(request.UserName) || String.IsNullOrEmpty(request.Password)))
      {
        r = new LoginResult("", "", "", "", "", this.LoginServerUrl, LoginState.LoggedOut, "", "");
        return new AuthenticationEventArgs(r);
      }

      XmlHttpRequest xhr = new XmlHttpRequest();

      xhr["serialno"] = this.serialno;
      // Sends the split user name; for fully qualified names the organisation goes separately as
      // org.
      xhr["username"] = this.UserName;
      xhr["password"] = request.Password;
      if (LoginResult.IsFullyQualifiedUsername(request.UserName))
        xhr["org"] = this.Organisation;
      if (!String.IsNullOrEmpty(request.SiteShortName))
        xhr["shortname"] = request.SiteShortName;
      xhr["tcc"] = request.TccServer;
      xhr.UserAgent = Assembly.GetExecutingAssembly().GetName().ToString();
      try
      {
        // The counter is pre-decremented, so three redirects are followed and the fourth "moved"
        // gives up.
        int followRedirection = 4;
        while (true)
        {
          xhr.DoRequestWithContent(this.LoginServerUrl, loginEndPoint, ApplicationFileCompatibility.Xml);

          if (!xhr.ResponseContains("login.result"))
          {
            LoggingClient.Log(Severity.Error, "No result returned by login request.  Url:{0}", this.LoginServerUrl);
            result = LoginState.ServiceError;
            failureReason = x.LoginServerProblemContactSupport;
          }

          string loginResult = xhr["login.result"];
          if (loginResult == "ok")
          {
            string session = xhr["login.session"];
            string status_update_interval = xhr["login.status_update_retention_interval"];

            string filestore = xhr["login.filestore_server"];
            // Yep, value is successful login
            result = LoginState.LoggedIn;
            // Only success builds r inside the loop. Every other outcome leaves r null, and a
            // result is built after the loop from result and failureReason.
            r = new LoginResult(request.UserName, request.Password, request.TccServer, request.SiteShortName, session, this.LoginServerUrl, LoginState.LoggedIn, "", status_update_interval);
            if (LoginResult.IsFullyQualifiedUsername(request.UserName))
            {
              Registry.SetValue(orgKey, "LastLoggedInOrganisation", Organisation);
              LoggingClient.Log(Severity.Information, "Login organisation updated by 'where' to <{0}>", Organisation);
            }
          }
          else if (loginResult == "moved")
          {
            // The server responded with a new url for the login server
            string lastLoginServerUrl = this.LoginServerUrl;
            // Clearing the URL makes RefreshLoginServerUrl bypass its one-hour cache and ask
            // "where" again.
            this.LoginServerUrl = "";
            string reason = this.RefreshLoginServerUrl();
            if (!(String.IsNullOrEmpty(reason)) || String.IsNullOrEmpty(this.LoginServerUrl))
            {
              failureReason = reason;
              result = LoginState.ServiceError;
            }
            else if (this.LoginServerUrl == lastLoginServerUrl)
            {
              // Stops here when "where" returns the same server, since retrying it would repeat
              // the same answer.
              LoggingClient.Log(Severity.Error, "Login says 'moved', but 'where' returns the same server name; giving up.  Url:" + lastLoginServerUrl);
              result = LoginState.ServiceError;
              failureReason = x.LoginServerProblemContactSupport;
            }
            else if (--followRedirection <= 0)
            {
              LoggingClient.Log(Severity.Error, "Login says 'moved', but results in too many redirections; giving up.  Url:" + lastLoginServerUrl);
              result = LoginState.ServiceError;
              failureReason = x.LoginServerProblemContactSupport;
            }
            else
              continue;
          }
          else
          {
            result = LoginState.ServiceError;
            if (xhr.ResponseContains("login.message"))
            {
              string message = xhr["login.message"];
              // A message containing "tcc login fail", in any letter case, means bad credentials;
              // any other message is passed through as the reason.
              if (message.ToLower().Contains("tcc login fail"))
              {
                result = LoginState.BadLoginCredentials;
                failureReason = x.LoginFailedIncorrectLoginCredentials;
              }
              else
                failureReason = message;
              LoggingClient.Log(Severity.Error, "Login has returned Result={0}, Message={1}, Url:{2}", loginResult, message, LoginServerUrl);
            }
            else
            {
              LoggingClient.Log(Severity.Error, "Login has returned Result={0} but no message, Url:{1}", loginResult, LoginServerUrl);
              failureReason = string.Format(x.LoginFailureCoz, loginResult);
            }
          }
          // Every branch except a followed redirect reaches this break, so each pass of the loop
          // tries one server.
          break;
        }
      }
      catch (XmlException)
      {
        // result keeps its ServiceError default on this path.
        LoggingClient.Log(Severity.Error, "Login response bad: {0}", xhr.ResponseXml);
        failureReason = "The login server returned unexpected information: " + this.LoginServerUrl;
      }
      catch (WebException we)
      {
        // HTTP errors are mapped by status code; Forbidden keeps whatever failureReason has been
        // set so far.
        HttpWebResponse response = we.Response as HttpWebResponse;
        if (response != null)
        {
          LoggingClient.Log(Severity.Information, "Login request; the server {0} responded with: {1}", this.LoginServerUrl, response.StatusCode);
          LoggingClient.Log(Severity.Information, "Login request; the WebException said: {0}", we.Message);
          switch (response.StatusCode)
          {
            case System.Net.HttpStatusCode.Forbidden:
              result = LoginState.ServiceError;
              break;
            case System.Net.HttpStatusCode.BadRequest:
              failureReason = "The login server request failed.";
              result = LoginState.ServiceError;
              break;
            case System.Net.HttpStatusCode.ServiceUnavailable:
              failureReason = "The login service is currently unavailable.";
              result = LoginState.ServiceUnavailable;
              break;
            default:
              result = LoginState.ServiceError;
              failureReason = "Unauthorized, " + response.StatusCode;
              break;
          }
        }
        else
        {
          result = LoginState.ServiceError;
          failureReason = "The login failed: " + we.Message;
        }
      }
      catch (Exception e)
      {
        result = LoginState.ServiceError;
        failureReason = "The login server request failed.";
        LoggingClient.Log(Severity.Error, "Login exception: " + e.ToString());
      }
      // Any failure zeroes the deadline, so the next attempt re-runs "where" before logging in.
      if (result != LoginState.LoggedIn)
      {
        this.nextUrlWhereCall = 0;
      }
      if (r == null)
      {
        r = new LoginResult(request.UserName, request.Password, request.TccServer, request.SiteShortName, "", this.LoginServerUrl, result, failureReason, "");
      }
      return new AuthenticationEventArgs(r);
    }
    /// <summary>
    /// Called from the constructor, so UserName, Organisation and the endpoint are set before
    /// Authenticate runs.
    /// </summary>
    private void ProcessFullyQualifiedUsername()
    {
      LoginResult.SplitFullyQualifiedUsername(request.UserName, out this.UserName, out this.Organisation);
      this.loginEndPoint = LoginResult.loginEndPoint(request.UserName);
    }

    /// <summary>
    /// Standalone check that sends a "where" request to the stored Login server. It returns "" when
    /// the request completes, otherwise "Failed: " plus the message, and never reads the reply.
    /// </summary>
    public static string TestInternetConnection()
    {
      string TccServer = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\Brimeto Mobile\Servers", "Login", "");
      XmlHttpRequest xhr = new XmlHttpRequest();
      xhr["where"] = null;
      xhr["serialno"] = MobileDeviceProperties.SerialNumber;
      string useThisLoginServerUrl = TccServer;
      try
      {
        xhr.DoRequest(useThisLoginServerUrl, "login2.php");
      }
      catch (WebException we)
      {
        return "Failed: " + we.Message;
      }
      catch (Exception e)
      {
        return "Failed: " + e.Message;
      }
      return "";
    }

  }
}
