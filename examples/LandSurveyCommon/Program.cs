// Example of Brimeto.LandSurveyMobile.Common (007). Each line typed is a command; the result is
// printed. With the local service and login server stand-ins running (see the README):
//   server <LocalService|Login> <value>   (the registry value that names a server)
//   log <Error|Warning|Information|Debug> <text>   traffic on|off   traffic?
//   shutdown   shuttingdown?   language <from> <to>
//   alert <Critical|Warning|Information> <text>   replace <text>   dismiss   alerts   alertstate
//   location   location3d   locations <n>
//   appmenu   launcher   area <left> <top> <width> <height>   area?
//   version   licence <product guid>
//   login <user[.organisation]> <password> [site]   sites   queryserver <user> <password> <site>
//   connected?   connections   lastconnection   dial <connection>   hangup   gprs?   wifi?
//   radio on|off   pin <pin>   puk <puk> <new pin>
//   device   paths   language?   compatibility
//   translate <X_token>   tile <name> <program> [arguments]   single <name>
//   share <name> <text>   shared <name>   get <url>   xml <xml> <element path>
//   match <pattern> <text>   history <key> <message>   attributes <name=value ...> (as a
//   response, then read back as a request)
//   quit
// Arguments: language=<name> and <server name>=<value>, set before the library reads them.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using Brimeto.LandSurveyMobile.Common;

namespace LandSurveyCommonExample
{
    /// <summary>
    /// Runs one command per line of standard input through Run and prints each reply. The static
    /// fields carry state from one command to the next: the last alert, the last login result, one
    /// connection object and one history that grows over the session.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Set by "alert"; "replace" and "dismiss" work on it, so they need an alert made first, or
        /// Main prints the error they raise.
        /// </summary>
        private static Alert s_alert;
        /// <summary>
        /// Stored by the login callback; "sites" takes the user name and session from it, so it
        /// needs a login first.
        /// </summary>
        private static LoginResult s_login;
        /// <summary>
        /// Made on first use by the Connection property and kept for the rest of the run.
        /// </summary>
        private static ActiveInternetConnection s_connection;
        /// <summary>
        /// Lines added by "history" stay for the whole run, so each "history" reply shows every
        /// earlier entry as well.
        /// </summary>
        private static readonly History s_history = new History();
        /// <summary>
        /// Registry.SetValue creates this key if it is missing; both the name=value arguments and
        /// the "server" command write server names here.
        /// </summary>
        private const string ServersKey = @"HKEY_LOCAL_MACHINE\Software\Brimeto Mobile\Servers";

        /// <summary>
        /// The example's translation manager: registered for the example's assembly, it loads the
        /// language pack &lt;language&gt;.LandSurveyCommonExample.dll beside the example and becomes
        /// TranslationManagerBase.ApplicationTranslationManager.
        /// </summary>
        private class ExampleTranslationManager : TranslationManagerBase
        {
            /// <summary>
            /// Main ignores the returned manager; the "translate" command reaches it through
            /// TranslationManagerBase.ApplicationTranslationManager.
            /// </summary>
            internal static TranslationManagerBase Register()
            {
                return GetLocalisedTranslationManager(typeof(ExampleTranslationManager).Assembly, new ExampleTranslationManager());
            }
        }

        /// <summary>
        /// The library reads the language and the local service's address once, so the arguments
        /// set them before its clients are made: "language=&lt;name&gt;" the language, any other
        /// "name=value" a server, as the server command does.
        /// </summary>
        public static void Main(string[] args)
        {
            // Each argument must contain '=', since its name and value are cut at the first one.
            foreach (string arg in args)
            {
                // For example, "language=German" gives name "language" and value "German", and
                // "Login=a=b" gives name "Login" and value "a=b".
                string name = arg.Substring(0, arg.IndexOf('=')), value = arg.Substring(arg.IndexOf('=') + 1);
                // The language goes to DefaultLanguage under the current user's version-specific
                // key, which CreateSubKey opens or makes; any other name goes under ServersKey.
                if (name == "language")
                    Microsoft.Win32.Registry.CurrentUser.CreateSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey()).SetValue("DefaultLanguage", value);
                else
                    Microsoft.Win32.Registry.SetValue(ServersKey, name, value);
            }
            // Registered after the arguments are written, so the language pack it loads follows a
            // language given on the command line.
            ExampleTranslationManager.Register();
            // These handlers are attached before the loop, so notifications that arrive while
            // commands run print as "event:" lines among the replies.
            ShutdownClient.Shutdown += delegate (ShutdownEventArgs a) { Console.WriteLine("event: shutdown notification"); };
            AppMenuRequestClient.AppMenuRequest += delegate (AppMenuRequestArgs a) { Console.WriteLine("event: app menu requested=" + a.Requested + " by " + a.Requestor); };
            LauncherToFrontClient.LauncherToFront += delegate (LauncherToFrontArgs a) { Console.WriteLine("event: launcher to front=" + a.LaucherToFrontRequested + " by " + a.Requestor); };
            Alert.AlertStateChange += delegate (object s, AlertsStateEventArgs a) { Console.WriteLine("event: alerts " + a.TotalAlerts + ", unviewed " + a.UnviewedAlerts + ", highest " + a.HighestUrgency); };
            string line;
            // Input ends at end of stream or at "quit", even with spaces around it.
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
            {
                // RemoveEmptyEntries stops repeated spaces from making empty words; a blank line
                // gives no words and is skipped.
                string[] w = line.Trim().Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (w.Length == 0)
                    continue;
                try
                {
                    // Run gets the words for fixed arguments and the trimmed line so that Rest can
                    // take free text with its spaces.
                    Console.WriteLine(Run(w, line.Trim()));
                }
                catch (Exception e)
                {
                    // A missing word, a number or enum name that doesn't parse, or a failing
                    // library call is printed here, and the loop takes the next line.
                    Console.WriteLine("error: " + e.GetType().Name + ": " + e.Message);
                }
            }
        }

        /// <summary>
        /// Returns everything after the first given number of words; for "log Error disk full" and
        /// 2, the split into at most three parts gives "disk full", and a line with too few words
        /// gives "".
        /// </summary>
        private static string Rest(string line, int words)
        {
            string[] parts = line.Split(new char[] { ' ' }, words + 1, StringSplitOptions.RemoveEmptyEntries);
            return parts.Length > words ? parts[words] : "";
        }

        /// <summary>
        /// Dispatches on the first word and returns the text to print; a first word with no
        /// matching case falls through to "unknown command".
        /// </summary>
        private static string Run(string[] w, string line)
        {
            switch (w[0])
            {
                case "server":
                    // Writes the value, then reads the URL back through the library, so the reply
                    // shows what the library resolves for that name.
                    Microsoft.Win32.Registry.SetValue(ServersKey, w[1], w[2]);
                    return w[1] + " = " + SurveyLocalServiceQuery.GetServerUrl(w[1]);
                case "log":
                    // Enum.Parse here is case-sensitive, so "Error" works while "error" throws.
                    LoggingClient.Log((Severity)Enum.Parse(typeof(Severity), w[1]), Rest(line, 2));
                    return "logged";
                case "traffic":
                    // Any word other than "on" turns traffic logging off.
                    LoggingClient.SLSTrafficLogging(w[1] == "on");
                    return "traffic logging " + w[1];
                case "traffic?":
                    return "traffic logging: " + LoggingClient.IsSLSTrafficLogging(true);
                case "shutdown":
                    ShutdownClient.ShutdownAllApplications();
                    return "shutdown asked";
                case "shuttingdown?":
                    return "shutting down: " + ShutdownClient.IsShuttingDown;
                case "language":
                    ShutdownClient.SetCurrentLanguageAndHandleReset(w[1], w[2]);
                    return "language change asked";
                case "alert":
                    // The urgency word is parsed case-sensitively and the text is everything after
                    // two words; the new alert replaces the one s_alert held before.
                    s_alert = new Alert(Rest(line, 2), (AlertUrgency)Enum.Parse(typeof(AlertUrgency), w[1]), true,
                        delegate (object s, HyperlinkEventArgs e) { Console.WriteLine("event: alert " + e.EventName); });
                    return "displayed: " + s_alert.Display();
                case "replace":
                    // The replacement text is everything after the command word, and the urgency
                    // is always Warning.
                    s_alert.Replace(Rest(line, 1), AlertUrgency.Warning);
                    return "replaced, displayed: " + s_alert.Displayed;
                case "dismiss":
                    s_alert.Dismiss();
                    Thread.Sleep(1000);
                    return "dismissed, displayed: " + s_alert.Displayed;
                case "alerts":
                    Alert.DisplayAlertsWindow();
                    return "alerts window asked";
                case "alertstate":
                    Alert.SendAlertChangeEvent();
                    return "alert state asked";
                case "location":
                // Both commands share one case; the command word alone decides whether a 3D
                // location is asked for.
                case "location3d":
                    return Show(LocationClient.GetLocation(w[0] == "location3d"));
                case "locations":
                    // The count word must parse as an int.
                    Location[] all = LocationClient.Locations(int.Parse(w[1]));
                    List<string> shown = new List<string>();
                    // The ?? lets the loop run on a null array; a null result then prints "no
                    // locations", and an empty array prints an empty line.
                    foreach (Location l in all ?? new Location[0])
                        shown.Add(Show(l));
                    return all == null ? "no locations" : string.Join("\n", shown.ToArray());
                case "appmenu":
                    return "app menu request: " + AppMenuRequestClient.RequestAppMenu("LandSurveyCommonExample");
                case "launcher":
                    return "launcher request: " + LauncherToFrontClient.LauncherToFrontRequest("LandSurveyCommonExample");
                case "area":
                    // The four numbers go to Rectangle(x, y, width, height) as left, top, width
                    // and height.
                    return "set: " + AppMenuRequestClient.SetAppScreenArea(new Rectangle(int.Parse(w[1]), int.Parse(w[2]), int.Parse(w[3]), int.Parse(w[4])));
                case "area?":
                    return "app screen area: " + AppMenuRequestClient.AppScreenArea;
                case "version":
                    int major, minor, revision, build;
                    string version = SlsInfoClient.Version(out major, out minor, out revision, out build);
                    return "local service version " + version + " (" + major + "." + minor + "." + build + "." + revision + ")";
                case "licence":
                    string message;
                    bool valid = SubscriptionServiceClient.IsBestLicenseValid(w[1], out message);
                    // The library's message is shown only when the licence is not valid.
                    return "licensed: " + valid + (valid ? "" : " - " + message);
                case "login":
                    // The arguments are user, password and an optional site, which defaults to "";
                    // the third request field is always empty.
                    LoginAuthenticator authenticator = new LoginAuthenticator(new LoginRequest(w[1], w[2], "", w.Length > 3 ? w[3] : ""),
                        delegate (object s, AuthenticationEventArgs e) { s_login = e.LoginResult; });
                    authenticator.Authenticate(null);
                    // Reads s_login right after Authenticate returns, so the callback must have
                    // run within that call.
                    return s_login.LoginState + " session=" + s_login.SessionId + " server=" + s_login.Server + " message=" + s_login.Message;
                case "sites":
                    // Needs an earlier "login", because the user name and session come from
                    // s_login.
                    BackgroundQueryCommand query = new BackgroundQueryCommand(SiteQueryFactory.QuerySiteList(s_login.UserName, s_login.SessionId, MobileDeviceProperties.SerialNumber));
                    return RunInBackground(query);
                case "queryserver":
                    return RunInBackground(new BackgroundQueryCommand(LoginFactory.QueryServer(w[1], w[2], w[3])));
                case "connected?":
                    return "internet connected: " + ActiveInternetConnection.IsConnected();
                case "connections":
                    return "RAS connections: " + ActiveInternetConnection.GetAllConnections().Length;
                case "lastconnection":
                    return "last used connection: '" + Connection.GetLastUsedConnectionName() + "'";
                case "dial":
                    // The connection is named by the second word.
                    return "dialled: " + Connection.EstablishConnectionUsingRNAappSyncAndWait(w[1], 5);
                case "hangup":
                    return "hung up: " + Connection.Hangup();
                case "gprs?":
                    return "GPRS connection: " + Connection.HaveAnActiveGPRSConnection();
                case "wifi?":
                    return "Wi-Fi or desktop connection: " + Connection.WifiOrDesktopConnection() + " '" + Connection.GetActiveDesktopOrWifiConnection() + "'";
                case "radio":
                    // The radio object is disposed after one switch; any word other than "on"
                    // switches it off.
                    using (PhoneRadio radio = new PhoneRadio())
                        return "phone radio " + w[1] + ": " + (w[1] == "on" ? radio.SwitchOn() : radio.SwitchOff());
                case "pin":
                    return "SIM PIN: " + PhoneRadio.SendSIMPin(w[1]);
                case "puk":
                    // The PUK comes first, then the new PIN.
                    return "SIM PUK: " + PhoneRadio.SendSIMPUK(w[1], w[2]);
                case "device":
                    return "model " + MobileDeviceProperties.DeviceModel + ", serial " + MobileDeviceProperties.SerialNumber + ", system " + MobileDeviceProperties.SystemVersion
                        + ", screen " + MobileDeviceProperties.ScreenSize + ", CE " + MobileDeviceProperties.IsCEDevice + ", tablet " + MobileDeviceProperties.IsTabletDevice
                        + ", SIP " + MobileDeviceProperties.RequiresSip + ", internet capable " + MobileDeviceProperties.InternetCapable;
                case "paths":
                    return "data " + GeneralSurveyPaths.GeneralSurveyDataDirectory + "\nsystem files " + GeneralSurveyPaths.SystemFilesDirectory
                        + "\nprograms " + GeneralSurveyPaths.CoreExeProgramDirectory + "\nlocale " + GeneralSurveyPaths.BaseLocalePath();
                case "language?":
                    return "language " + LanguageSetting.Language + ", culture " + LanguageSetting.Culture;
                case "compatibility":
                    return ApplicationFileCompatibility.Xml;
                case "translate":
                    return TranslationManagerBase.ApplicationTranslationManager.TranslateText(w[1]);
                case "tile":
                    // A launcher tile is read from its registry key, here one of the example's own.
                    using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\LandSurveyCommonExample\" + w[1]))
                    {
                        // The launch arguments are everything after the tile name and program.
                        key.SetValue("arguments", Rest(line, 3));
                        RegisteredApplicationEntry tile = new RegisteredApplicationEntry(key, w[1], w[1], w[1], w[2], "");
                        tile.Launch(true);
                        // Waits three seconds after launching before Running is read.
                        Thread.Sleep(3000);
                        return "launched " + tile + ", running: " + tile.Running;
                    }
                case "single":
                    // A different name gives a separate instance check.
                    return "another instance running: " + new SingleApplication(w[1]).SwitchToCurrentInstance();
                case "share":
                    InterprocessMemory written = new InterprocessMemory(w[1], 4096);
                    // The text after the name is written under that name, where "shared" or
                    // another process can read it back.
                    written.Write(Rest(line, 2));
                    return "written to " + w[1];
                case "shared":
                    using (InterprocessMemory read = new InterprocessMemory(w[1]))
                        return read.IsOpen ? "read: " + read.ReadString() : "no shared memory " + w[1];
                case "get":
                    XmlHttpRequest request = new XmlHttpRequest();
                    // The URL must be one word; the parsed response XML is printed.
                    request.DoRequest(w[1]);
                    return request.ResponseXml.ToString();
                case "xml":
                    // The XML and the element path are single words, so the XML cannot contain
                    // spaces.
                    return new SimpleXmlParser(w[1])[w[2]];
                case "match":
                    // The pattern and the text are one word each.
                    return "match: " + Wildcard.Match(w[1], w[2]);
                case "history":
                    s_history.Add(w[1], Rest(line, 2));
                    List<string> lines = new List<string>();
                    foreach (History.Line l in s_history.Lines)
                        lines.Add(l.datetime.ToString("HH:mm:ss") + " " + l.action + ": " + l.details);
                    return string.Join("\n", lines.ToArray());
                case "attributes":
                    AttributeList attributes = new AttributeList();
                    for (int i = 1; i < w.Length; i++)
                        attributes.Add(w[i].Split('=')[0], w[i].Substring(w[i].IndexOf('=') + 1));
                    // The list writes responses and reads requests: the bytes built go back in as
                    // a request.
                    string built = System.Text.Encoding.UTF8.GetString(attributes.ToXmlBytes());
                    byte[] requestBytes = System.Text.Encoding.UTF8.GetBytes(built.Replace("<Response", "<Request").Replace("</Response>", "</Request>"));
                    // The list read from the request bytes is printed through its ToString below
                    // the XML built from it.
                    return built + "\nrequest read:" + new AttributeList(requestBytes, 0, requestBytes.Length);
            }
            return "unknown command";
        }

        private static ActiveInternetConnection Connection
        {
            // Created once and reused, so "dial", "hangup" and the other connection commands all
            // act on the same object.
            get { return s_connection ?? (s_connection = new ActiveInternetConnection()); }
        }

        private static string Show(Location l)
        {
            // The "u" format prints the time as a universal sortable date and time.
            return l == null ? "no location" : l.Type + " " + l.Latitude + ", " + l.Longitude + " height " + l.Height + " accuracy " + l.Accuracy + " at " + l.MeasuredTime.ToString("u");
        }

        /// <summary>
        /// Starts the query and waits up to 30 seconds for the first progress event whose state is
        /// not Started; that event's result is formatted with its sites.
        /// </summary>
        private static string RunInBackground(BackgroundQueryCommand command)
        {
            ManualResetEvent done = new ManualResetEvent(false);
            QueryResult result = null;
            command.CommandProgressEvent += delegate (object s, QueryEventArgs e)
            {
                Console.WriteLine("event: " + e.State);
                // A Started event is only printed; any other state stores the result and releases
                // the wait.
                if (e.State != QueryEventArgs.StateEnum.Started)
                {
                    result = e.Result;
                    done.Set();
                }
            };
            command.Start();
            // If no result arrives within 30000 ms, the reply is "no answer" and no sites are
            // read.
            if (!done.WaitOne(30000))
                return "no answer";
            List<string> sites = new List<string>();
            foreach (SiteInfo site in result.Sites)
                sites.Add(site.ShortName + " " + site.LongName);
            return "result '" + result.Result + "' session " + result.Session + " error '" + result.LastError + "' sites: " + string.Join(", ", sites.ToArray());
        }
    }
}
