/*
 * Brings the launcher to the front and tells subscribers about such requests, using
 * "AppMenuRequest" queries to a local service. The static constructor registers a handler on one
 * long-lived query. Each notification queues a thread-pool item, which fetches the current request
 * state with a fresh query and raises LauncherToFront with it. The flag and requestor are kept in
 * static fields between the fetch and the raise.
 */
namespace Brimeto.LandSurveyMobile.Common
{
  using System.Runtime.CompilerServices;
  using System.Threading;

  public static class LauncherToFrontClient
  {
    private static LauncherToFrontHandler OnLauncherToFrontEvent;

    public static event LauncherToFrontHandler LauncherToFront
    {
      // Synchronized static accessors lock on the type, so concurrent subscribes and unsubscribes
      // cannot lose a delegate.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add
      {
        OnLauncherToFrontEvent += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove
      {
        OnLauncherToFrontEvent -= value;
      }
    }

    private static SurveyLocalServiceQuery slsQuery;
    private static bool launcherToFrontRequested;
    private static string requestor;

    static LauncherToFrontClient()
    {
      slsQuery = new SurveyLocalServiceQuery("AppMenuRequest");
      slsQuery.SetNotificationHandler(LauncherToFrontRequestProcessor);
    }

    public static bool GetLauncherToFrontData()
    {
      SurveyLocalServiceQuery slsQuery = new SurveyLocalServiceQuery("AppMenuRequest");
      slsQuery["Action"] = "LauncherToFrontRequested";
      if (slsQuery.RunQuery())
      {
        // The reply key is read exactly as spelled here, and any value other than "True" counts as
        // not requested.
        launcherToFrontRequested = slsQuery["LaucherToFront"] == "True";
        requestor = slsQuery["Requestor"];
        return true;
      }
      return false;
    }

    public static bool LauncherToFrontRequest(string appName)
    {
      SurveyLocalServiceQuery slsQuery = new SurveyLocalServiceQuery("AppMenuRequest");
      slsQuery["Action"] = "BringLauncherToFront";
      slsQuery["Requestor"] = appName;
      slsQuery.RunQuery();
      // Success is judged from the reply's Result alone, whatever RunQuery returns.
      return (slsQuery["Result"] == "Ok");
    }

    private static void LauncherToFrontRequestProcessor(string service, int notificationCount)
    {
      // Notifications are dropped while nothing is subscribed, and the query and event run off the
      // notifying thread.
      if (OnLauncherToFrontEvent != null)
        // Use a background thread
        ThreadPool.QueueUserWorkItem(OnLauncherToFrontRequest);
    }

    private static void OnLauncherToFrontRequest(object state)
    {
      try
      {
        if (OnLauncherToFrontEvent != null)
        {
          if (GetLauncherToFrontData())
          {
            // Notify all applications
            OnLauncherToFrontEvent(new LauncherToFrontArgs(launcherToFrontRequested, requestor));
          }
        }
      }
      catch (System.Exception e)
      {
        // Errors from the fetch or from subscribers are logged so they do not escape the pool
        // thread.
        LoggingClient.Log(Severity.Error, e.Message);
      }
    }
  }

  public class LauncherToFrontArgs : System.EventArgs
  {
    public readonly bool LaucherToFrontRequested;
    public readonly string Requestor;

    /// <summary>
    /// Leaves Requestor null.
    /// </summary>
    public LauncherToFrontArgs(bool result)
    {
      this.LaucherToFrontRequested = result;
    }

    public LauncherToFrontArgs(bool result, string requestor)
    {
      this.LaucherToFrontRequested = result;
      this.Requestor = requestor;
    }
  }
}
