/*
 * Exchanges app-menu requests and screen-area settings with a local service, using
 * SurveyLocalServiceQuery objects that all target "AppMenuRequest". Each call builds a fresh
 * query, sets an "Action" key and reads the reply keys. One query made in the static constructor
 * only receives notifications. When the service signals, work is handed to the thread pool, which
 * fetches the current request through GetAppMenuRequestData and raises AppMenuRequest with the
 * values it cached. Those cached fields are shared by both paths, so the event carries whatever
 * the latest successful fetch stored.
 */
using System;
using System.Threading;
using System.Drawing;

namespace Brimeto.LandSurveyMobile.Common
{
  public delegate void AppMenuRequestHandler(AppMenuRequestArgs result);

  public static class AppMenuRequestClient
  {
    /// <summary>
    /// Backing delegate for the AppMenuRequest event; it is null while nobody is subscribed, and
    /// the notification path checks this before doing any work.
    /// </summary>
    private static AppMenuRequestHandler AppMenuRequestHandlers;
    public static event AppMenuRequestHandler AppMenuRequest
    {
      // Synchronized on the type, so concurrent adds and removes cannot lose each other's combined
      // delegate.
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      add { AppMenuRequestHandlers += value; }
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      remove { AppMenuRequestHandlers -= value; }
    }

    /// <summary>
    /// Held for the type's lifetime and used only for notifications; every request method builds
    /// its own query instead.
    /// </summary>
    private static SurveyLocalServiceQuery appMenuRequestClient;
    /// <summary>
    /// Written only by GetAppMenuRequestData on a successful query, so a failed query leaves the
    /// previous values in place.
    /// </summary>
    private static bool _appMenuRequested;
    private static string _requestor;

    static AppMenuRequestClient()
    {
      appMenuRequestClient = new SurveyLocalServiceQuery("AppMenuRequest");
      appMenuRequestClient.SetNotificationHandler(AppMenuRequestProcessor);
    }

    /// <summary>
    /// Returns RunQuery's success, and refreshes both cached fields only on success. MenuRequested
    /// counts as true only for the exact string "True".
    /// </summary>
    public static bool GetAppMenuRequestData()
    {
      SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("AppMenuRequest");
      query["Action"] = "GetRequest";
      bool ok = query.RunQuery();
      if (ok)
      {
        _appMenuRequested = (query["MenuRequested"] == "True");
        _requestor = query["Requestor"];
      }
      return ok;
    }
    /// <summary>
    /// Success is judged from the reply's Result key being "Ok", not from RunQuery's return value.
    /// </summary>
    public static bool RequestAppMenu(string appName)
    {
      SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("AppMenuRequest");
      query["Action"] = "AddRequest";
      query["Requestor"] = appName;
      query.RunQuery();
      return (query["Result"] == "Ok");
    }

    public static bool SetAppScreenArea(Rectangle asa)
    {
      SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("AppMenuRequest");
      query["Action"] = "SetAppScreenArea";
      query["Top"] = asa.Top.ToString();
      query["Left"] = asa.Left.ToString();
      query["Width"] = asa.Width.ToString();
      query["Height"] = asa.Height.ToString();
      query.RunQuery();
      return (query["Result"] == "Ok");
    }
    /// <summary>
    /// Sends the same SetAppScreenArea action, but with only the Top and Left keys; no Width or
    /// Height is put on this query.
    /// </summary>
    public static bool SetAppLocation(int Top, int Left)
    {
      SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("AppMenuRequest");
      query["Action"] = "SetAppScreenArea";
      query["Top"] = Top.ToString();
      query["Left"] = Left.ToString();
      query.RunQuery();
      return (query["Result"] == "Ok");
    }
    /// <summary>
    /// Same action as SetAppLocation, but with only the Width and Height keys.
    /// </summary>
    public static bool SetAppSize(int Width, int Height)
    {
      SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("AppMenuRequest");

      query["Action"] = "SetAppScreenArea";
      query["Width"] = Width.ToString();
      query["Height"] = Height.ToString();
      query.RunQuery();
      return (query["Result"] == "Ok");
    }
    /// <summary>
    /// Each read makes a service round trip. A failed query yields an empty Rectangle, and
    /// Convert.ToInt32 throws if a returned value is not numeric.
    /// </summary>
    public static Rectangle AppScreenArea
    {
      get
      {
        SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("AppMenuRequest");
        query["Action"] = "GetAppScreenArea";
        if (query.RunQuery())
        {
          int left = Convert.ToInt32(query["Left"]);
          int top = Convert.ToInt32(query["Top"]);
          int width = Convert.ToInt32(query["Width"]);
          int height = Convert.ToInt32(query["Height"]);
          // Rectangle takes x then y, so Left goes before Top here.
          return new Rectangle(left, top, width, height);
        }
        return new Rectangle();
      }
    }

    /// <summary>
    /// The service name and count are ignored; work is queued only when someone has subscribed.
    /// </summary>
    private static void AppMenuRequestProcessor(string service, int notificationCount)
    {
      if (AppMenuRequestHandlers != null)
      {
        // Runs on a pool thread, so the notification callback returns at once while the query and
        // the handlers run.
        ThreadPool.QueueUserWorkItem(OnAppMenuRequest);
      }
    }

    /// <summary>
    /// Rechecks for subscribers, since they may have been removed after queuing. Exceptions from
    /// the query or from any handler are logged instead of being left unhandled on the pool thread.
    /// </summary>
    private static void OnAppMenuRequest(object state)
    {
      try
      {
        if (AppMenuRequestHandlers != null)
        {
          if (GetAppMenuRequestData())
            AppMenuRequestHandlers.Invoke(new AppMenuRequestArgs(_appMenuRequested, _requestor));
        }
      }
      catch (Exception e)
      {
        LoggingClient.Log(Severity.Error, e.Message);
      }
    }

  }
  /// <summary>
  /// Event payload; the one-argument constructor leaves Requestor null.
  /// </summary>
  public class AppMenuRequestArgs : EventArgs
  {
    public readonly bool Requested;
    public readonly string Requestor;
    public AppMenuRequestArgs(bool result)
    {
      this.Requested = result;
    }
    public AppMenuRequestArgs(bool result, string requestor)
    {
      this.Requested = result;
      this.Requestor = requestor;
    }
  }
}
