/*
 * Runs the service clients against a local service process and a login server started in this test
 * process. xUnit builds LocalServiceFixture once for the test class. The fixture writes the
 * position and account files, stores the login server address in the registry, starts
 * LocalService.exe under mono, waits for its first output line and keeps draining the rest. It
 * kills the process on Dispose. Each test calls the static clients and checks their replies
 * against those files, the log file and what the service answers.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Brimeto.LandSurveyMobile.Common;
using Microsoft.Win32;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The local service stand-in, run as its own process at the port the registry names (the
    /// clients' default without it), and the login server stand-in, for the 007 clients.
    /// </summary>
    public class LocalServiceFixture : IDisposable
    {
        /// <summary>
        /// Its port must stay the one passed to LoginServer.Program.Start below.
        /// </summary>
        public const string LoginServerUrl = "http://127.0.0.1:18779/";
        public readonly string LogFile = Path.GetFullPath("local-service-test.log");
        private readonly Process m_service;

        public LocalServiceFixture()
        {
            // Location3D is checked against the first three numbers of the first line.
            File.WriteAllText("service-positions.txt", "45.4215 -75.6972 70 3 1.2 1.8 2.1 9\n45.5 -75.5 0 2 2.5 3 3.2 5\n");
            // Account bob with password secret and sites S1 and S2; the login test expects Site
            // Two as the second site.
            File.WriteAllText("service-accounts.txt", "bob secret S1=Site One;S2=Site Two\n");
            // Removed so the log assertion only sees entries written during this run.
            File.Delete(LogFile);
            // Flushed, so the service process reads it from Mono's registry files at once.
            using (RegistryKey servers = Registry.LocalMachine.CreateSubKey(@"Software\Brimeto Mobile\Servers"))
            {
                servers.SetValue("Login", LoginServerUrl);
                servers.Flush();
            }
            // The log path is quoted so that a folder name with spaces stays one argument.
            ProcessStartInfo start = new ProcessStartInfo("mono", "LocalService.exe \"" + LogFile + "\" service-positions.txt");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            m_service = Process.Start(start);
            // Blocks until the service writes its first line, so no client call runs before that.
            m_service.StandardOutput.ReadLine();
            // Drains the rest of the output on a background thread so the service does not stall
            // on a full pipe, and the thread does not keep the test host alive.
            new Thread(delegate () { m_service.StandardOutput.ReadToEnd(); }) { IsBackground = true }.Start();
            LoginServer.Program.Start(18779, "Acme", "service-accounts.txt");
        }

        public void Dispose()
        {
            m_service.Kill();
            m_service.WaitForExit();
        }
    }

    public class LocalServiceClientTests : IClassFixture<LocalServiceFixture>
    {
        private readonly LocalServiceFixture m_fixture;

        public LocalServiceClientTests(LocalServiceFixture fixture)
        {
            // Calling TestApp.Load makes sure the framework has been loaded once before these
            // clients run.
            TestApp.Load();
            m_fixture = fixture;
        }

        [Fact]
        public void ClientsGetTheServiceRepliesAndTheShutdownNotification()
        {
            int notifications = 0;
            // The count is raised with Interlocked because the notification can arrive on another
            // thread.
            ShutdownClient.Shutdown += delegate (ShutdownEventArgs a) { Interlocked.Increment(ref notifications); };
            LoggingClient.Log(Severity.Warning, "probe <5 & 6>");
            // The text with angle brackets and an ampersand must appear in the log exactly as it
            // was sent.
            Assert.Contains("Warning probe <5 & 6>", File.ReadAllText(m_fixture.LogFile));

            Location fix = LocationClient.Location3D;
            Assert.Equal(45.4215, fix.Latitude);
            Assert.Equal(-75.6972, fix.Longitude);
            Assert.Equal(70, fix.Height);
            Assert.Null(LocationClient.Location3D);
            Assert.Equal(2, LocationClient.Locations(2).Length);

            int major, minor, revision, build;
            Assert.Equal("1.2.3.4", SlsInfoClient.Version(out major, out minor, out revision, out build));
            // The fourth number, 4, comes back in revision.
            Assert.Equal(4, revision);

            Assert.False(ShutdownClient.IsShuttingDown);
            Thread.Sleep(500);
            ShutdownClient.ShutdownAllApplications();
            // Polls up to 50 times at 100 ms, about five seconds, for the notification.
            for (int i = 0; i < 50 && notifications == 0; i++)
                Thread.Sleep(100);
            // Exactly one notification must have arrived, and after it the shutdown flag is set.
            Assert.Equal(1, notifications);
            Assert.True(ShutdownClient.IsShuttingDown);
        }

        [Fact]
        public void AnAlertIsDisplayedCountedAndGoneAfterItsDismissal()
        {
            AlertsStateEventArgs state = null;
            string clicked = null;
            Alert.AlertStateChange += delegate (object s, AlertsStateEventArgs a) { state = a; };
            // The handler records the event name that the alert's dismissal passes to it.
            Alert alert = new Alert("Gas high at well 7", AlertUrgency.Critical, true, delegate (object s, HyperlinkEventArgs e) { clicked = e.EventName; });
            Assert.True(alert.Display());
            // Raises AlertStateChange, which the handler above stores in state.
            Alert.SendAlertChangeEvent();
            Assert.Equal(AlertUrgency.Critical, state.HighestUrgency);
            Assert.Equal(1, state.UnviewedAlerts);

            alert.Dismiss();
            // Displayed is polled for up to about five seconds because the dismissal takes effect
            // after Dismiss returns.
            for (int i = 0; i < 50 && alert.Displayed; i++)
                Thread.Sleep(100);
            Assert.Equal("AutoDismiss", clicked);
            Assert.False(alert.Displayed);
            Alert.SendAlertChangeEvent();
            Assert.Equal(0, state.TotalAlerts);

            // One without a click handler is gone after its dismissal too.
            Alert plain = new Alert("Battery low", AlertUrgency.Critical, true);
            Assert.True(plain.Display());
            plain.Dismiss();
            for (int i = 0; i < 50 && plain.Displayed; i++)
                Thread.Sleep(100);
            Assert.False(plain.Displayed);
        }

        [Fact]
        public void TheSubscriptionServiceRefusesEveryProduct()
        {
            string message;
            // A fresh GUID names a product with no license, so the check fails with the
            // missing-file message.
            Assert.False(SubscriptionServiceClient.IsBestLicenseValid(Guid.NewGuid().ToString(), out message));
            Assert.StartsWith("License file is missing.", message);
            Assert.Equal(SubscriptionServiceClient.LicenseState.None, new SubscriptionServiceClient().GetLicenseState(Guid.NewGuid().ToString()));
        }

        [Fact]
        public void LoginKeepsTheSessionForTheSiteListAndTellsBadCredentialsApart()
        {
            LoginResult result = null;
            // The user name carries the company name the fixture gave the login server; result is
            // read right after Authenticate, so the callback has run by then, and Server must be
            // the registry address.
            new LoginAuthenticator(new LoginRequest("bob.Acme", "secret", "", ""), delegate (object s, AuthenticationEventArgs e) { result = e.LoginResult; }).Authenticate(null);
            Assert.Equal(LoginState.LoggedIn, result.LoginState);
            Assert.Equal(LocalServiceFixture.LoginServerUrl, result.Server);

            // The session id from this login is passed on to the site list query.
            SiteListCommand sites = SiteQueryFactory.QuerySiteList("bob.Acme", result.SessionId, MobileDeviceProperties.SerialNumber);
            sites.Start();
            // Index 1 is the second site in the accounts file, S2.
            Assert.Equal("Site Two", sites.Result.Sites[1].LongName);

            new LoginAuthenticator(new LoginRequest("bob", "wrong", "", ""), delegate (object s, AuthenticationEventArgs e) { result = e.LoginResult; }).Authenticate(null);
            Assert.Equal(LoginState.BadLoginCredentials, result.LoginState);

            // The local service query with the right password and site S1 answers OK.
            LocalServicesCommand query = LoginFactory.QueryServer("bob", "secret", "S1");
            query.Start();
            Assert.Equal("OK", query.Result.Result);
        }

        [Fact]
        public void WithoutAPhoneRadioTheSimAndDialUpCallsAnswerAsAbsent()
        {
            // With no phone radio present, the SIM and dial-up calls give their empty answers:
            // unknown SIM status, status 0, no phonebook entries, no hang-up and no GPRS
            // connection.
            Assert.Equal(PhoneRadio.SIMStatus.SIM_E_UNKNOWN, PhoneRadio.SendSIMPin("1234"));
            Assert.Equal(0, PhoneRadio.GetSimStatus());
            ActiveInternetConnection connection = new ActiveInternetConnection();
            Assert.Equal(0, connection.GetNumberOfRASBookEntries());
            Assert.False(connection.Hangup());
            Assert.False(ActiveInternetConnection.RASConnectionStillExists("GPRS"));
        }

        [Fact]
        public void TranslationTokensKeepTheirColonAndUnknownOnesStayAsGiven()
        {
            TranslationManagerBase texts = TranslationManagerBase.ApplicationTranslationManager;
            // X_Units: comes back as Units: with its colon kept, while an unknown token and a
            // plain word come back unchanged.
            Assert.Equal("Units:", texts.TranslateText("X_Units:"));
            Assert.Equal("X_NoSuchToken", texts.TranslateText("X_NoSuchToken"));
            Assert.Equal("Plain", texts.TranslateText("Plain"));
        }

        [Fact]
        public void SharedMemoryWrittenUnderANameIsReadBackThroughAnother()
        {
            // The writer creates a 64-byte block under TestShared; the reader opens the same name
            // without a size and is disposed before the writer.
            using (InterprocessMemory written = new InterprocessMemory("TestShared", 64))
            {
                written.Write("readings 12.5");
                using (InterprocessMemory read = new InterprocessMemory("TestShared"))
                    Assert.Equal("readings 12.5", read.ReadString());
            }
        }
    }
}
