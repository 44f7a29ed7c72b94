/*
 * Alerts are shown through a local survey service: each Alert keeps its HTML, urgency and
 * suppressable flag, and the nested static AlertClient turns Display, Replace, Dismiss and window
 * requests into "Alert" service queries tagged with one client id per process. An alert's service
 * id stays -1 until Add succeeds, and Displayed depends on that id. A notification handler,
 * registered once, takes pending events from the service, passes each event name to the owning
 * alert's click handler, and removes alerts whose event is AutoDismiss. Subscribers to
 * AlertStateChange get totals and the highest urgency parsed from status replies.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// A class for managing string representations of alerts that are displayed in a popup box at the top of 
    /// the screen.
    /// </summary>
    public class Alert
    {
        /// <summary>
        /// Called with the Alert as sender and one event name taken from the service for that
        /// alert, such as "AutoDismiss".
        /// </summary>
        public delegate void AlertClickHandler(object sender, HyperlinkEventArgs eventArgs);

        public delegate void AlertsStateChangeHandler(object sender, AlertsStateEventArgs args);

        /// <summary>
        /// Sent as the query body when the alert is added, and as the AlertString value when it is
        /// replaced.
        /// </summary>
        internal string alertHtml;
        internal AlertUrgency urgency;
        internal bool suppressable = false;
        internal AlertClickHandler eventHandler = null;
        /// <summary>
        /// -1 means not shown; Add stores the id the service returns and Remove sets it back to -1.
        /// </summary>
        internal int alertId = -1;

        /// <summary>
        /// Constructors the the Alert object.
        /// </summary>
        public Alert(string alertHtml, AlertUrgency urgency, bool suppressable)
        {
            this.alertHtml = alertHtml;
            this.urgency = urgency;
            this.suppressable = suppressable;
        }

        /// <summary>
        /// Constructors the the Alert object.
        /// </summary>
        public Alert(string alertHtml, AlertUrgency urgency, bool suppressable, AlertClickHandler alertEventHandler)
        {
            this.alertHtml = alertHtml;
            this.urgency = urgency;
            this.suppressable = suppressable;
            this.eventHandler = alertEventHandler;
        }

        /// <summary>
        /// The new text and urgency are always kept, but only sent now if the alert is already
        /// shown; otherwise they go out on the next Display.
        /// </summary>
        public void Replace(string alertHtml, AlertUrgency urgency)
        {
            this.alertHtml = alertHtml;
            this.urgency = urgency;

            if (Displayed)
                AlertClient.Replace(this);
        }

        /// <summary>
        /// Returns false when the query fails or the service's Result is empty or not "OK"; on Add
        /// failure the id stays -1.
        /// </summary>
        public bool Display()
        {
            if (Displayed)
                return AlertClient.Replace(this);
            else
                return AlertClient.Add(this);
        }


        /// <summary>
        /// Returns True if this alert is being displayed.
        /// </summary>
        public bool Displayed
        {
            get { return alertId >= 0; }
        }

        /// <summary>
        /// Dismisses this alert.
        /// </summary>
        public void Dismiss()
        {
            // Only asks the service to raise AutoDismiss; the id is cleared by Remove when that
            // event comes back through AlertNotificationHandler.
            if (Displayed)
                AlertClient.DismissAlert(alertId);
        }

        public static void DisplayAlertsWindow()
        {
            // IntPtr.Zero is sent as the parent handle, i.e. no parent window.
            AlertClient.DisplayAlertsWindow(IntPtr.Zero);
        }

        public static void DisplayAlertsWindow(IntPtr parentWindowHandle)
        {
            AlertClient.DisplayAlertsWindow(parentWindowHandle);
        }

        /// <summary>
        /// Read by AlertNotificationHandler and NotifyStateChange to decide whether state events
        /// are needed.
        /// </summary>
        private static AlertsStateChangeHandler AlertStateChangeHandler;

        public static event AlertsStateChangeHandler AlertStateChange
        {
            // On a static accessor, Synchronized locks on the Alert type, so adding and removing
            // handlers from several threads do not lose each other's delegates.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { AlertStateChangeHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { AlertStateChangeHandler -= value; }
        }

        public static void SendAlertChangeEvent()
        {
            // Asks the service for its status and, on success, raises AlertStateChange with the
            // reply's counts.
            AlertClient.SendAlertChangeEvent();
        }

        private static class AlertClient
        {
            /// <summary>
            /// A new GUID per process, added as ClientId to every query so the service can tell
            /// this process's alerts apart.
            /// </summary>
            internal readonly static string MyClientId;
            private static EventHandler alertChangeHandler;
            private static SurveyLocalServiceQuery alertNotifier;
            /// <summary>
            /// Alerts added from this process; AlertNotificationHandler matches incoming event ids
            /// against it.
            /// </summary>
            private static List<Alert> instances;

            static AlertClient()
            {
                alertChangeHandler = null;
                alertNotifier = null;
                instances = new List<Alert>();

                MyClientId = Guid.NewGuid().ToString();
                // Runs once, on first use of AlertClient, so the notification handler is set
                // before any alert is added.
                StartHandlingServiceEvents();
            }

            public static bool Add(Alert alert)
            {
                // The alert is listed before the query runs, and the sent AlertId is -1 because
                // Display only calls Add for alerts not yet shown.
                instances.Add(alert);
                StartHandlingServiceEvents();

                SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                query["Action"] = "AddAlert";
                query["AlertId"] = alert.alertId.ToString();
                query["Urgency"] = alert.urgency.ToString();
                query["Suppressable"] = alert.suppressable.ToString();
                if (InternalRunQuery(query, alert.alertHtml))
                {
                    // After the run the same key holds the id chosen by the service, e.g. "12"
                    // makes the alert Displayed.
                    alert.alertId = int.Parse(query["AlertId"]);
                    return true;
                }

                return false;
            }

            public static void Remove(Alert alert)
            {
                if (alert.alertId >= 0)
                {
                    SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                    query["Action"] = "DeleteAlert";
                    query["AlertId"] = alert.alertId.ToString();
                    InternalRunQuery(query);
                    // Reset after the delete query whatever its result, so the alert counts as not
                    // shown.
                    alert.alertId = -1;
                }

                int index = instances.IndexOf(alert);
                if (index >= 0)
                    instances.RemoveAt(index);
            }

            internal static bool Replace(Alert alert)
            {
                if (alert.alertId >= 0)
                {
                    SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                    query["Action"] = "ReplaceAlert";
                    query["AlertId"] = alert.alertId.ToString();
                    query["Urgency"] = alert.urgency.ToString();
                    query["AlertString"] = alert.alertHtml;
                    query["Suppressable"] = alert.suppressable.ToString();
                    return InternalRunQuery(query);
                }

                // An alert that was never added can't be replaced, so nothing is sent.
                return false;
            }

            public static IEnumerator<Alert> MyAlerts
            {
                get
                {
                    foreach (Alert instance in instances)
                        yield return instance;
                }
            }

            public static void SetAlertChangeEventHandler(EventHandler alertChangeEventHandler)
            {
                alertChangeHandler = alertChangeEventHandler;
            }

            internal static void SendAlertChangeEvent()
            {
                SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                query["Action"] = "GetStatus";
                if (InternalRunQuery(query))
                    NotifyStateChange(query);
            }

            public static List<DisplayableAlert> CurrentAlerts
            {
                get
                {
                    List<DisplayableAlert> list;
                    SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                    query["Action"] = "ListAlerts";
                    // An empty reply body gives an empty list rather than an error.
                    if (InternalRunQuery(query) && !String.IsNullOrEmpty(query.ResponseInnerXml))
                    {
                        SimpleXmlParser parser = new SimpleXmlParser(query.ResponseInnerXml);
                        int count = parser.Count("AlertList.Alert");
                        list = new List<DisplayableAlert>(count);
                        for (int i = 0; i < count; i++)
                        {
                            int alertId = int.Parse(parser["AlertList.Alert[]:Id", i]);
                            string urgency = parser["AlertList.Alert[]:Urgency", i];
                            // The element's own content is the alert HTML, while Id and Urgency
                            // come from its attributes.
                            string html = parser["AlertList.Alert[]", i];
                            list.Add(new DisplayableAlert(alertId, urgency, html));
                        }

                        // Sorts by DisplayableAlert.CompareTo: lower urgency first, newer (higher)
                        // ids first within one urgency.
                        list.Sort();

                        return list;
                    }

                    return new List<DisplayableAlert>(0);
                }
            }

            public static bool RaiseEvent(int alertId, string eventName)
            {
                SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                query["Action"] = "RaiseEvent";
                query["AlertId"] = alertId.ToString();
                query["EventName"] = eventName;
                return InternalRunQuery(query);
            }

            internal static void DismissAlert(int alertId)
            {
                SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                // Dismissal is an event raised on the alert, the same path RaiseEvent uses, with
                // the fixed name "AutoDismiss".
                query["Action"] = "RaiseEvent";
                query["AlertId"] = alertId.ToString();
                query["EventName"] = "AutoDismiss";
                InternalRunQuery(query);
            }

            private static void StartHandlingServiceEvents()
            {
                // The null check keeps one notifier for the process, even though both the static
                // constructor and Add call this.
                if (alertNotifier == null)
                {
                    alertNotifier = new SurveyLocalServiceQuery("Alert");
                    alertNotifier.SetNotificationHandler(new SurveyLocalServiceQuery.NotificationHandler(AlertNotificationHandler));
                }
            }

            private static void AlertNotificationHandler(string service, int notificationCount)
            {
                // The plain change handler is told first, before any query, on every notification.
                if (alertChangeHandler != null)
                    alertChangeHandler(null, new EventArgs());

                // With no local alerts and no state subscriber there is nobody to inform, so
                // events are not taken from the service.
                if (instances.Count == 0 && AlertStateChangeHandler == null)
                    return;

                SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                query["Action"] = "TakeEvents";
                InternalRunQuery(query);
                NotifyStateChange(query);

                if (!String.IsNullOrEmpty(query.ResponseInnerXml))
                {
                    SimpleXmlParser parser = new SimpleXmlParser(query.ResponseInnerXml);
                    for (int i = 0; i < parser.Count("AlertList.Alert"); i++)
                    {
                        int alertId = int.Parse(parser["AlertList.Alert[]:Id", i]);
                        string events = parser["AlertList.Alert[]:Events", i];
                        if (events == String.Empty)
                            continue;

                        // A copy is walked because Remove may drop the alert from instances during
                        // the loop.
                        foreach (Alert alert in instances.ToArray())
                        {
                            if (alert.alertId == alertId)
                            {
                                if (events.Contains(";"))
                                {
                                    // Several events for one alert arrive joined by ';', e.g.
                                    // "Open;AutoDismiss" calls the handler twice, then removes the
                                    // alert.
                                    string[] eventsList = events.Split(';');
                                    foreach (string anEvent in eventsList)
                                    {
                                        if (alert.eventHandler != null)
                                            alert.eventHandler(alert, new HyperlinkEventArgs(anEvent));

                                        if (anEvent == "AutoDismiss")
                                            Remove(alert);
                                    }
                                }
                                else
                                {
                                    if (alert.eventHandler != null)
                                        alert.eventHandler(alert, new HyperlinkEventArgs(events));

                                    if (events == "AutoDismiss")
                                            Remove(alert);
                                }
                            }
                        }
                    }
                }
            }

            public static void DisplayAlertsWindow(IntPtr parentHwnd)
            {
                SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Alert");
                query["Action"] = "DisplayAlerts";
                query["ParentHwnd"] = parentHwnd.ToString();
                InternalRunQuery(query);
            }

            private static void NotifyStateChange(SurveyLocalServiceQuery query)
            {
                // A reply with no TotalAlerts, for example from a failed TakeEvents, raises
                // nothing.
                if (AlertStateChangeHandler != null && !String.IsNullOrEmpty(query["TotalAlerts"]))
                {
                    int totalAlerts = int.Parse(query["TotalAlerts"]);
                    int newAlerts = int.Parse(query["NewAlerts"]);

                    AlertUrgency highest = AlertUrgency.Information;
                    // Case-sensitive parse; a missing or unknown HighAlert leaves the urgency at
                    // Information instead of throwing.
                    try { highest = (AlertUrgency)Enum.Parse(highest.GetType(), query["HighAlert"], false); }
                    catch (ArgumentException) { }

                    AlertStateChangeHandler(null, new AlertsStateEventArgs(totalAlerts, newAlerts, highest));
                }
            }

            internal static bool InternalRunQuery(SurveyLocalServiceQuery query)
            {
                return InternalRunQuery(query, null);
            }

            private static bool InternalRunQuery(SurveyLocalServiceQuery query, string innerHtml)
            {
                query["ClientId"] = MyClientId;
                if (!query.RunQuery(innerHtml))
                    return false;

                // An empty Result returns false without logging, unlike any other non-"OK" value.
                if (query["Result"] == "")
                    return false;

                if (query["Result"] != "OK")
                {
                    LoggingClient.Log(Severity.Error, "Alert query failed: " + query.ToString());
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// Read-only snapshot of one service-side alert for the alerts list, ordered by CompareTo.
        /// </summary>
        public class DisplayableAlert : IComparable
        {
            public readonly string DisplayHtml;
            public readonly AlertUrgency Urgency;
            public readonly int AlertId;

            public DisplayableAlert(int alertId, string urgency, string displayText)
            {
                AlertId = alertId;
                DisplayHtml = displayText;
                // Unlike HighAlert in NotifyStateChange, the urgency text here is parsed ignoring
                // case.
                Urgency = (AlertUrgency)Enum.Parse(Urgency.GetType(), urgency, true);
            }

            public int CompareTo(Object obj)
            {
                DisplayableAlert alert = obj as DisplayableAlert;
                // Any other object, including null, sorts before this one.
                if (alert == null)
                    return 1;

                // Urgency ordinal is weighted far above the id, so urgency decides first; e.g.
                // urgency 1 with id 5 gives 214748359 and with id 7 gives 214748357, so id 7 comes
                // first.
                int n1 = ((int)this.Urgency * 214748364) - this.AlertId;
                int n2 = ((int)alert.Urgency * 214748364) - alert.AlertId;

                if (n1 < n2)
                    return -1;

                if (n1 > n2)
                    return 1;

                return 0;
            }
        }
    }

    public class HyperlinkEventArgs : EventArgs
    {
        public readonly string EventName;
        public HyperlinkEventArgs(string eventName) { EventName = eventName; }
    }

    public class AlertsStateEventArgs : EventArgs
    {
        public readonly int TotalAlerts;
        /// <summary>
        /// Filled from the service's NewAlerts value.
        /// </summary>
        public readonly int UnviewedAlerts;
        public readonly AlertUrgency HighestUrgency;

        public AlertsStateEventArgs(int totalAlerts, int unviewedAlerts, AlertUrgency highestUrgency)
        {
            TotalAlerts = totalAlerts;
            UnviewedAlerts = unviewedAlerts;
            HighestUrgency = highestUrgency;
        }
    }
}
