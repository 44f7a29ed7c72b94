// Stand-in for the survey local service that 007's clients query. It holds the running mutex
// the clients look for, listens on 127.0.0.1 at the port of the registry value
// HKLM\Software\Brimeto Mobile\Servers\LocalService ("host:port", 13003 without it), reads
// "<Request Service=... ...>[<Payload>...</Payload>]</Request>" requests on kept connections and
// answers each with one "<Response ...><Payload>...</Payload></Response>". Notifications release
// the named semaphore "LocalServiceEventCounter_<service>" (007's own named objects). Services:
//   Logging         AppendToLog appends "<time> <source> <severity> <text>" lines to the log file;
//                   SLS traffic logging on/off
//   Shutdown        What=All (and ChangeLanguage) starts a shutdown and notifies; IsShutdownInProgress
//   Alert           the alert list (add, replace, delete, status), events kept for their client
//                   and notified, DisplayAlerts marks all as seen
//   Location        2D/3D fixes from a position file as the GPS stand-in reads it ("latitude
//                   longitude altitude fix hdop vdop pdop satellites", the next line each time)
//   AppMenuRequest  app menu and launcher-to-front requests, notified; the app screen area
//   SLS_Info        this program's version
//   Subscription    a licence service without a licence file: it always refuses
//   Login           QueryServer logs in at the web login server of HKLM\...\Servers\Login
// Every request and answer is printed.
//   mono LocalService.exe <log file> <position file>
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;
using Brimeto.LandSurveyMobile.Common;

namespace LocalService
{
    public static class Program
    {
        private class AlertEntry
        {
            public int Id;
            public string ClientId;
            public string Urgency;
            public string Html;
            public bool Seen;
        }

        private static readonly object s_lock = new object();
        private static readonly Dictionary<string, CrossProcessEventCounter> s_counters = new Dictionary<string, CrossProcessEventCounter>();
        private static readonly List<AlertEntry> s_alerts = new List<AlertEntry>();
        private static readonly Dictionary<string, List<KeyValuePair<int, string>>> s_alertEvents = new Dictionary<string, List<KeyValuePair<int, string>>>();
        private static int s_lastAlertId;
        private static string s_logFile;
        private static string[] s_positions = new string[0];
        private static int s_nextPosition;
        private static bool s_trafficLogging;
        private static bool s_shuttingDown;
        private static bool s_menuRequested;
        private static string s_menuRequestor = "";
        private static bool s_launcherRequested;
        private static string s_launcherRequestor = "";
        private static int[] s_screenArea = new int[] { 0, 0, 240, 320 };

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: LocalService.exe <log file> <position file>");
                return 2;
            }
            if (!Start(args[0], args[1]))
            {
                Console.Error.WriteLine("the local service is already running");
                return 1;
            }
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>Takes the running mutex and listens; false when another service holds it.</summary>
        public static bool Start(string logFile, string positionFile)
        {
            IntPtr mutex = NativeMethods.CreateMutex(0, true, SurveyLocalServiceQuery.RunningMutexName);
            if (NativeMethods.WaitForSingleObject(mutex, 0) != NativeMethods.WAIT_OBJECT_0)
                return false;
            s_logFile = logFile;
            if (File.Exists(positionFile))
                s_positions = Array.FindAll(File.ReadAllLines(positionFile), delegate (string l) { return l.Trim().Length > 0 && !l.TrimStart().StartsWith("#"); });
            int port = 13003;
            string address = SurveyLocalServiceQuery.GetServerUrl("LocalService");
            if (!string.IsNullOrEmpty(address) && address.Contains(":"))
                port = int.Parse(address.Substring(address.LastIndexOf(':') + 1));
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("local service on 127.0.0.1:" + port);
            new Thread(delegate ()
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(delegate () { Serve(client); }) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
            return true;
        }

        private static void Serve(TcpClient client)
        {
            NetworkStream stream = client.GetStream();
            StringBuilder pending = new StringBuilder();
            byte[] buffer = new byte[4096];
            Decoder decoder = Encoding.UTF8.GetDecoder();
            char[] chars = new char[4096];
            try
            {
                int read;
                while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    pending.Append(chars, 0, decoder.GetChars(buffer, 0, read, chars, 0));
                    int end;
                    while ((end = pending.ToString().IndexOf("</Request>")) >= 0)
                    {
                        string request = pending.ToString(0, end + "</Request>".Length).Trim();
                        pending.Remove(0, end + "</Request>".Length);
                        string reply = Answer(request);
                        Console.WriteLine(request + "\n  -> " + reply);
                        byte[] bytes = Encoding.UTF8.GetBytes(reply);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
            }
            catch (IOException)
            {
            }
            client.Close();
        }

        /// <summary>The reply to one request; the attributes are written as given, the inner XML as is.</summary>
        public static string Answer(string requestXml)
        {
            Dictionary<string, string> reply = new Dictionary<string, string>();
            string inner = "";
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(requestXml);
                XmlElement request = doc.DocumentElement;
                XmlNode payload = request.SelectSingleNode("Payload");
                // All services run under one lock, so requests from different connections are
                // answered one at a time; any exception, a failed Enum.Parse or int.Parse
                // included, becomes an XmlProcessingError attribute with an empty payload, keeping
                // whatever reply attributes were set before it.
                lock (s_lock)
                    inner = Dispatch(request, payload, reply);
            }
            catch (Exception e)
            {
                reply["XmlProcessingError"] = e.Message;
            }
            StringBuilder response = new StringBuilder("<Response");
            foreach (KeyValuePair<string, string> a in reply)
                response.Append(" " + a.Key + "=\"" + SecurityElement.Escape(a.Value) + "\"");
            return response.Append("><Payload>" + inner + "</Payload></Response>").ToString();
        }

        private static string Dispatch(XmlElement request, XmlNode payload, Dictionary<string, string> reply)
        {
            string action = request.GetAttribute("Action");
            switch (request.GetAttribute("Service"))
            {
                case "Logging":
                    if (action == "AppendToLog")
                        foreach (XmlNode text in payload.SelectNodes("text"))
                            File.AppendAllText(s_logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + request.GetAttribute("Source") + " "
                                + request.GetAttribute("Severity") + " " + text.InnerText + Environment.NewLine);
                    else if (action == "StartSLSTrafficLogging" || action == "StopSLSTrafficLogging")
                        s_trafficLogging = action == "StartSLSTrafficLogging";
                    reply["Result"] = action == "IsSLSTrafficLogging" ? s_trafficLogging.ToString() : "OK";
                    return "";
                case "Shutdown":
                    string what = request.GetAttribute("What");
                    if (what == "IsShutdownInProgress")
                    {
                        reply["Result"] = s_shuttingDown.ToString();
                        return "";
                    }
                    if (what == "All" || what == "ChangeLanguage")
                    {
                        // The flag is never cleared in this stub, so IsShutdownInProgress stays
                        // True for the rest of the process.
                        s_shuttingDown = true;
                        Notify("Shutdown");
                    }
                    reply["Result"] = "OK";
                    return "";
                case "Alert":
                    return AlertAnswer(action, request, payload, reply);
                case "Location":
                    return LocationAnswer(action, request, reply);
                case "AppMenuRequest":
                    return AppMenuAnswer(action, request, reply);
                case "SLS_Info":
                    Version version = Assembly.GetExecutingAssembly().GetName().Version;
                    reply["Result"] = "OK";
                    reply["VersionString"] = version.ToString();
                    reply["VersionMajor"] = version.Major.ToString();
                    reply["VersionMinor"] = version.Minor.ToString();
                    reply["VersionRevision"] = version.Revision.ToString();
                    reply["VersionBuild"] = version.Build.ToString();
                    return "";
                case "Subscription":
                    // No licence file: its state is Missing (3), no product has a licence.
                    reply["Result"] = "OK";
                    if (action == "GetLicenseFileState")
                        reply["LicenseFileState"] = "3";
                    if (action == "GetLicenseDetailsForProduct")
                        return "<MatchesForProductGuid></MatchesForProductGuid>";
                    return action == "GetProducts" ? "<license></license>" : "";
                case "Login":
                    return LoginAnswer(request, reply);
            }
            reply["Result"] = "Error";
            reply["ErrorMessage"] = "Unknown service";
            return "";
        }

        private static string AlertAnswer(string action, XmlElement request, XmlNode payload, Dictionary<string, string> reply)
        {
            string clientId = request.GetAttribute("ClientId");
            AlertEntry alert = s_alerts.Find(delegate (AlertEntry a) { return a.Id.ToString() == request.GetAttribute("AlertId"); });
            reply["Result"] = "OK";
            switch (action)
            {
                case "AddAlert":
                    // Ids count up from 1 and are not reused after a delete.
                    alert = new AlertEntry { Id = ++s_lastAlertId, ClientId = clientId, Urgency = request.GetAttribute("Urgency"), Html = payload == null ? "" : payload.InnerXml };
                    s_alerts.Add(alert);
                    reply["AlertId"] = alert.Id.ToString();
                    Notify("Alert");
                    break;
                case "ReplaceAlert":
                case "DeleteAlert":
                case "RaiseEvent":
                    if (alert == null)
                    {
                        reply["Result"] = "Error";
                        reply["ErrorMessage"] = "No alert " + request.GetAttribute("AlertId");
                        break;
                    }
                    if (action == "ReplaceAlert")
                    {
                        alert.Urgency = request.GetAttribute("Urgency");
                        // ReplaceAlert takes its new text from the AlertString attribute, while
                        // AddAlert takes it from the payload's inner XML.
                        alert.Html = request.GetAttribute("AlertString");
                        alert.Seen = false;
                    }
                    else if (action == "DeleteAlert")
                        s_alerts.Remove(alert);
                    else
                    {
                        if (!s_alertEvents.ContainsKey(alert.ClientId))
                            s_alertEvents[alert.ClientId] = new List<KeyValuePair<int, string>>();
                        // Events pile up under the client that added the alert, not the caller,
                        // until that client sends TakeEvents.
                        s_alertEvents[alert.ClientId].Add(new KeyValuePair<int, string>(alert.Id, request.GetAttribute("EventName")));
                    }
                    Notify("Alert");
                    break;
                case "DisplayAlerts":
                    foreach (AlertEntry a in s_alerts)
                        a.Seen = true;
                    Notify("Alert");
                    break;
                case "TakeEvents":
                    StringBuilder list = new StringBuilder("<AlertList>");
                    List<KeyValuePair<int, string>> events;
                    if (s_alertEvents.TryGetValue(clientId, out events))
                    {
                        s_alertEvents.Remove(clientId);
                        Dictionary<int, string> byAlert = new Dictionary<int, string>();
                        foreach (KeyValuePair<int, string> e in events)
                            byAlert[e.Key] = byAlert.ContainsKey(e.Key) ? byAlert[e.Key] + ";" + e.Value : e.Value;
                        foreach (KeyValuePair<int, string> e in byAlert)
                            list.Append("<Alert Id=\"" + e.Key + "\" Events=\"" + SecurityElement.Escape(e.Value) + "\" />");
                    }
                    AlertStatus(reply);
                    return list.Append("</AlertList>").ToString();
                case "ListAlerts":
                    StringBuilder all = new StringBuilder("<AlertList>");
                    foreach (AlertEntry a in s_alerts)
                        all.Append("<Alert Id=\"" + a.Id + "\" Urgency=\"" + a.Urgency + "\">" + SecurityElement.Escape(a.Html) + "</Alert>");
                    return all.Append("</AlertList>").ToString();
            }
            AlertStatus(reply);
            return "";
        }

        /// <summary>TotalAlerts, NewAlerts (not yet seen) and HighAlert (the most urgent).</summary>
        private static void AlertStatus(Dictionary<string, string> reply)
        {
            AlertUrgency high = AlertUrgency.NoAlert;
            int unseen = 0;
            foreach (AlertEntry a in s_alerts)
            {
                // Each stored Urgency must parse as an AlertUrgency name or number; an alert added
                // without one makes every later status request fail into XmlProcessingError. The
                // lowest value other than NoAlert counts as the most urgent.
                AlertUrgency urgency = (AlertUrgency)Enum.Parse(typeof(AlertUrgency), a.Urgency);
                if (high == AlertUrgency.NoAlert || (urgency != AlertUrgency.NoAlert && urgency < high))
                    high = urgency;
                if (!a.Seen)
                    unseen++;
            }
            reply["TotalAlerts"] = s_alerts.Count.ToString();
            reply["NewAlerts"] = unseen.ToString();
            reply["HighAlert"] = high.ToString();
        }

        private static string LocationAnswer(string action, XmlElement request, Dictionary<string, string> reply)
        {
            // GetLocations asks for up to MaxCount fixes, and any other action asks for one;
            // Result is None when none is left after skipping.
            int count = action == "GetLocations" ? int.Parse(request.GetAttribute("MaxCount")) : 1;
            StringBuilder locations = new StringBuilder();
            for (int i = 0; i < count && s_positions.Length > 0; i++)
            {
                string[] f = s_positions[s_nextPosition].Split(new char[] { ' ', '\t', ',' }, StringSplitOptions.RemoveEmptyEntries);
                s_nextPosition = (s_nextPosition + 1) % s_positions.Length;
                CultureInfo inv = CultureInfo.InvariantCulture;
                double lat = double.Parse(f[0], inv), lon = double.Parse(f[1], inv);
                int fix = int.Parse(f[3], inv);
                // Skipped lines still advance the file and use up a turn of the loop. Times are
                // made up from the clock, a second apart and ending now: with MaxCount 3 they are
                // now minus 2 s, now minus 1 s and now. Height is given only for 3D fixes.
                if (fix < 2 || (fix < 3 && action == "Get3DLocation"))
                    continue;
                // The horizontal dilution of precision stands for the accuracy in metres.
                locations.Append("<Location Type=\"" + fix + "D\" Method=\"GNSS\" Source=\"Position file\" Time=\""
                    + DateTime.UtcNow.AddSeconds(i - count + 1).ToString("u", inv) + "\" Accuracy=\"" + Math.Max(double.Parse(f[4], inv), 1e-6).ToString(inv) + "\">"
                    + "<Latitude>" + (lat < 0 ? "S" : "N") + Math.Abs(lat).ToString(inv) + "</Latitude>"
                    + "<Longitude>" + (lon < 0 ? "W" : "E") + Math.Abs(lon).ToString(inv) + "</Longitude>"
                    + "<Height>" + (fix == 3 ? f[2] : "") + "</Height></Location>");
            }
            reply["Result"] = locations.Length > 0 ? "OK" : "None";
            return locations.ToString();
        }

        private static string AppMenuAnswer(string action, XmlElement request, Dictionary<string, string> reply)
        {
            reply["Result"] = "Ok";
            switch (action)
            {
                case "AddRequest":
                    s_menuRequested = true;
                    s_menuRequestor = request.GetAttribute("Requestor");
                    Notify("AppMenuRequest");
                    break;
                case "BringLauncherToFront":
                    s_launcherRequested = true;
                    s_launcherRequestor = request.GetAttribute("Requestor");
                    Notify("AppMenuRequest");
                    break;
                case "GetRequest":
                    reply["MenuRequested"] = s_menuRequested.ToString();
                    reply["Requestor"] = s_menuRequestor;
                    // Reading the request clears its flag, so each AddRequest is reported once,
                    // with the last requestor; LauncherToFrontRequested works the same way.
                    s_menuRequested = false;
                    break;
                case "LauncherToFrontRequested":
                    reply["LaucherToFront"] = s_launcherRequested.ToString();
                    reply["Requestor"] = s_launcherRequestor;
                    s_launcherRequested = false;
                    break;
                case "SetAppScreenArea":
                    string[] names = { "Left", "Top", "Width", "Height" };
                    for (int i = 0; i < names.Length; i++)
                        if (request.HasAttribute(names[i]))
                            s_screenArea[i] = int.Parse(request.GetAttribute(names[i]));
                    break;
                case "GetAppScreenArea":
                    reply["Left"] = s_screenArea[0].ToString();
                    reply["Top"] = s_screenArea[1].ToString();
                    reply["Width"] = s_screenArea[2].ToString();
                    reply["Height"] = s_screenArea[3].ToString();
                    break;
            }
            return "";
        }

        /// <summary>Logs in at the web login server the registry names, as the device's service does.</summary>
        private static string LoginAnswer(XmlElement request, Dictionary<string, string> reply)
        {
            string server = SurveyLocalServiceQuery.GetServerUrl("Login") ?? "";
            reply["Username"] = request.GetAttribute("Username");
            reply["Sitename"] = request.GetAttribute("Sitename");
            reply["ServerToUse"] = server;
            try
            {
                string url = server + "login2.php?username=" + Uri.EscapeDataString(request.GetAttribute("Username"))
                    + "&password=" + Uri.EscapeDataString(request.GetAttribute("Password")) + "&shortname=" + Uri.EscapeDataString(request.GetAttribute("Sitename"));
                XmlDocument login = new XmlDocument();
                using (WebClient web = new WebClient())
                    login.LoadXml(web.UploadString(url, "<SupportedVersions></SupportedVersions>"));
                bool ok = login.SelectSingleNode("login/result") != null && login.SelectSingleNode("login/result").InnerText == "ok";
                reply["Result"] = ok ? "OK" : "Unauthorized";
                if (ok)
                    reply["Session"] = login.SelectSingleNode("login/session").InnerText;
                else if (login.SelectSingleNode("login/message") != null)
                    reply["ErrorMessage"] = login.SelectSingleNode("login/message").InnerText;
            }
            catch (Exception e)
            {
                reply["Result"] = "Error";
                reply["ErrorMessage"] = e.Message;
            }
            return "";
        }

        private static void Notify(string service)
        {
            CrossProcessEventCounter counter;
            if (!s_counters.TryGetValue(service, out counter))
                s_counters[service] = counter = new CrossProcessEventCounter("LocalServiceEventCounter_" + service);
            counter.Increment();
        }
    }
}
