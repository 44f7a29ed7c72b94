/*
 * Loads the framework from test files and checks typed user settings, workflow runs, culture
 * texts, themes, expression evaluation, property paths, alert audio and the single-instance guard.
 * TestApp's static constructor runs once per test process, on the first TestApp.Load call. It
 * loads once with no configuration, then writes configuration, theme, image and workflow files and
 * loads again. The workflow steps are RecordJob instances that append to the shared Runs list,
 * which a test later compares in order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Norlanor;
using Norlanor.Util;
using Norlanor.Workflow.Jobs;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// A headless step of the test workflows: records "StepName:Input" and ends in Result; Output
    /// carries its name out.
    /// </summary>
    public class RecordJob : HeadlessJob
    {
        /// <summary>
        /// Static, so every step of every workflow adds to one list, in the order the steps start.
        /// </summary>
        public static readonly List<string> Runs = new List<string>();

        /// <summary>
        /// Set from each job's Result setting; Start passes it to SetState, and the matching state
        /// name picks the next step.
        /// </summary>
        public string Result { get; set; }
        /// <summary>
        /// Input and Output are bound through the job's In and Out variables in the workflow files.
        /// </summary>
        public string Input { get; set; }
        public string Output { get; set; }

        public override void Start()
        {
            // For B, whose Input is bound to X after A wrote its name there, this records B:A.
            Runs.Add(StepName + ":" + Input);
            Output = StepName;
            SetState(Result);
        }
    }

    /// <summary>
    /// Loads the framework the way the program does (LoadApplication), once for all tests: first
    /// with no configuration, then with the files below written beside the test host.
    /// </summary>
    static class TestApp
    {
        /// <summary>
        /// True when the first load, made without a config folder, left NorlanorConfig null.
        /// </summary>
        public static readonly bool LoadingStoppedWithoutConfig;

        static TestApp()
        {
            string appPath = NorlanorCore.Instance.EnvironmentManager.AppPath;
            // Removed so that the first LoadApplication finds no configuration.
            if (Directory.Exists(appPath + "config"))
                Directory.Delete(appPath + "config", true);
            // Greeting sits in a subcategory and must still be found by its key; de-DE has only
            // Greeting, for the culture-change test.
            Write(appPath + "cultures/en-US.xml", "<culture name='en-US'><category name='System'><trans key='System.OK' value='OK'/>"
                + "<category name='Sub'><trans key='Greeting' value='Hello'/></category></category></culture>");
            Write(appPath + "cultures/de-DE.xml", "<culture name='de-DE'><category name='System'><trans key='Greeting' value='Hallo'/></category></culture>");

            NorlanorCore.Instance.LoadApplication();
            LoadingStoppedWithoutConfig = NorlanorCore.Instance.NorlanorConfig == null;

            // The theme is listed under the primary screen's own size, so it applies to the screen
            // the tests run on.
            Size screen = Screen.PrimaryScreen.Bounds.Size;
            // Both plug-ins come from the program's executable and are set to start automatically.
            Write(appPath + "config/NorlanorConfig.xml", "<norlanorConfig mainWorkflowFile='main.xml' commonWorkflowFile='common.xml'>"
                + "<themeManifest><themeScreenInfo screenWidth='" + screen.Width + "' screenHeight='" + screen.Height + "'>"
                + "<themeFileInfo name='T' fileName='test.xml'/></themeScreenInfo></themeManifest>"
                + "<plugInManifest><plugInDeviceInfo deviceKey='default'>" + PlugIn("FIDEngine") + PlugIn("FIDService")
                + "</plugInDeviceInfo></plugInManifest></norlanorConfig>");
            // The image path is relative to the themes folder, where the bitmap below is saved.
            Write(appPath + "themes/test.xml", "<theme name='T'><color key='Screen.Body.Back' red='1' green='2' blue='3'/>"
                + "<font key='smallbold' name='Tahoma' size='8' style='Bold'/><image key='checkbox' fileName='images/box.png'/></theme>");
            Directory.CreateDirectory(appPath + "themes/images");
            // A 3 by 2 bitmap, the size the theme test expects back.
            using (Bitmap box = new Bitmap(3, 2))
                box.Save(appPath + "themes/images/box.png");

            // Every job step runs RecordJob from this test assembly.
            string job = "AssemblyName='CSharpTests.dll' ClassName='CSharpTests.RecordJob'";
            // A writes its name to X; B reads X and ends in MessageOnly, which B does not list.
            // Step 3 runs sub.xml with X as SubIn and takes back SubOut as Y. E reads Y and ends
            // in Finished, which has no next step.
            Write(appPath + "workflows/main.xml", "<Workflow StartStepID='1'><Steps>"
                + "<Job ID='1' Name='A' " + job + "><States><State Name='Next' NextStepID='2'/></States>"
                + Result("Next") + "<Variables><Variable Name='Output' WFVariable='X' Direction='Out'/></Variables></Job>"
                + "<Job ID='2' Name='B' " + job + "><States><State Name='Done' NextStepID='3'/></States>"
                + Result("MessageOnly") + "<Variables><Variable Name='Input' WFVariable='X' Direction='In'/></Variables></Job>"
                + "<ExternalWF ID='3' Name='Sub' Path='sub.xml'><States><State Name='Done' NextStepID='4'/></States><Variables>"
                + "<Variable Name='SubIn' WFVariable='X' Direction='In'/><Variable Name='SubOut' WFVariable='Y' Direction='Out'/></Variables></ExternalWF>"
                + "<Job ID='4' Name='E' " + job + "><States><State Name='Finished'/></States>"
                + Result("Finished") + "<Variables><Variable Name='Input' WFVariable='Y' Direction='In'/></Variables></Job>"
                + "</Steps></Workflow>");
            // Its first job, a PassState, lists MessageOnly leading to C, whose Done has no next
            // step.
            Write(appPath + "workflows/common.xml", "<Workflow StartStepID='1'><Steps>"
                + "<Job ID='1' Name='Common' AssemblyName='Norlanor.dll' ClassName='Norlanor.Workflow.Jobs.PassState'>"
                + "<States><State Name='MessageOnly' NextStepID='2'/></States>"
                + "<Variables><Variable Name='CommonState' WFVariable='CommonState' Direction='In'/></Variables></Job>"
                + "<Job ID='2' Name='C' " + job + "><States><State Name='Done'/></States>" + Result("Done") + "</Job>"
                + "</Steps></Workflow>");
            // D reads SubIn and writes its name to SubOut, so E later records E:D.
            Write(appPath + "workflows/sub.xml", "<Workflow StartStepID='1'><Steps>"
                + "<Job ID='1' Name='D' " + job + "><States><State Name='Done'/></States>" + Result("Done")
                + "<Variables><Variable Name='Input' WFVariable='SubIn' Direction='In'/><Variable Name='Output' WFVariable='SubOut' Direction='Out'/></Variables></Job>"
                + "</Steps></Workflow>");

            // Loads again with every file above in place.
            NorlanorCore.Instance.LoadApplication();
        }

        /// <summary>
        /// Empty: calling it only makes the runtime run the static constructor, once, before the
        /// caller goes on.
        /// </summary>
        public static void Load()
        {
        }

        /// <summary>
        /// For FIDEngine this gives plugInKey fidengine and a type name ending in .FIDEngine.
        /// </summary>
        static string PlugIn(string name)
        {
            return "<plugInTypeInfo plugInKey='" + name.ToLower() + "' autoStart='true' typeName='SiteFID_Monitor." + name
                + "' assemblyName='SiteFID_Monitor.exe'/>";
        }

        static string Result(string state)
        {
            // The Result setting is a string, which the workflow sets on RecordJob.Result.
            return "<Settings><Setting Name='Result' Type='System.String' Value='" + state + "'/></Settings>";
        }

        static void Write(string path, string text)
        {
            // Creates the parent folders first, because WriteAllText fails on a missing folder.
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
        }
    }

    public class NorlanorTests
    {
        public NorlanorTests()
        {
            TestApp.Load();
        }

        [Fact]
        public void UserSettingsAreWrittenWithTheirTypesAndReadBackAsThem()
        {
            UserSettingsManager manager = NorlanorCore.Instance.UserSettingsManager;
            // Whole seconds only, so the saved and reloaded times compare equal.
            DateTime visited = new DateTime(2026, 12, 1, 9, 30, 15);
            object[][] values = {
                new object[] { "TestName", Norlanor.Configuration.SettingTypeEnum.SETTINGTYPE_STRING, "Grace" },
                new object[] { "TestCount", Norlanor.Configuration.SettingTypeEnum.SETTINGTYPE_INTEGER, 7 },
                new object[] { "TestPrice", Norlanor.Configuration.SettingTypeEnum.SETTINGTYPE_DOUBLE, 3.75 },
                new object[] { "TestDone", Norlanor.Configuration.SettingTypeEnum.SETTINGTYPE_BOOLEAN, true },
                new object[] { "TestVisited", Norlanor.Configuration.SettingTypeEnum.SETTINGTYPE_DATETIME, visited } };
            foreach (object[] v in values)
            {
                // A setting left from an earlier run is reused, so a key is not added twice.
                Norlanor.Configuration.Setting setting = manager.GetUserSetting((string)v[0]);
                if (setting == null)
                {
                    setting = new Norlanor.Configuration.Setting { Key = (string)v[0], SettingType = (Norlanor.Configuration.SettingTypeEnum)v[1] };
                    manager.AddUserSetting(setting);
                }
                setting.Value = v[2];
            }
            Assert.True(manager.Save());

            // A fresh manager that loads from storage, so the values come from what Save wrote and
            // not from memory.
            UserSettingsManager reloaded = new UserSettingsManager();
            reloaded.Load();
            try
            {
                Assert.Equal("Grace", reloaded.GetString("TestName", null));
                Assert.Equal(7, reloaded.GetInt32("TestCount", 0));
                Assert.Equal(3.75, reloaded.GetDouble("TestPrice", 0));
                Assert.True(reloaded.GetBoolean("TestDone", false));
                Assert.Equal(visited, reloaded.GetDateTime("TestVisited", DateTime.MinValue));
            }
            finally
            {
                reloaded.Dispose();
            }
        }

        [Fact]
        public void LoadingStopsWhenTheConfigIsMissing()
        {
            Assert.True(TestApp.LoadingStoppedWithoutConfig);
        }

        [Fact]
        public void MainWorkflowFollowsStatesThroughCommonAndSubWorkflowsPassingVariables()
        {
            // B ends in MessageOnly, which only the common workflow lists: it runs C, and its
            // Done takes B on to the sub-workflow (D gets X in, hands its name out as Y).
            Assert.Equal(new[] { "A:", "B:A", "C:", "D:A", "E:D" }, RecordJob.Runs);
        }

        [Fact]
        public void CultureTextsByKeyAndCultureChange()
        {
            // Keys match in any case and at any category depth; an unknown key comes back as
            // given.
            Assert.Equal("OK", CultureManager.GetString("system.ok"));
            Assert.Equal("Hello", CultureManager.GetString("Greeting"));
            Assert.Equal("No.Such.Key", CultureManager.GetString("No.Such.Key"));

            bool changed = false;
            CultureChangedEventHandler handler = () => changed = true;
            CultureManager.CultureChanged += handler;
            try
            {
                // Loading de-DE must raise CultureChanged and switch both the texts and the number
                // formatting.
                Assert.True(CultureManager.LoadCulture("de-DE"));
                Assert.True(changed);
                Assert.Equal("Hallo", CultureManager.GetString("Greeting"));
                // 1.5 in the 0.00 pattern gives 1,50 with the German decimal comma.
                Assert.Equal("1,50", CultureManager.FormatObject(1.5, "0.00"));
                // No fr-FR file exists, so loading fails and de-DE stays current.
                Assert.False(CultureManager.LoadCulture("fr-FR"));
                Assert.Equal("de-DE", CultureManager.CurrentCultureInfo.Name);
            }
            finally
            {
                CultureManager.CultureChanged -= handler;
                // Puts en-US back so the other tests keep English texts.
                CultureManager.LoadCulture("en-US");
            }
        }

        [Fact]
        public void ThemeForTheScreenSizeGivesColoursFontsAndImages()
        {
            Theme theme = ThemeManager.CurrentTheme;
            // Keys match in any case; an unknown font falls back to the default system font and an
            // unknown image gives null.
            Assert.Equal(Color.FromArgb(1, 2, 3), theme.GetColor("screen.body.back"));
            Assert.True(theme.GetFont("SmallBold").Bold);
            Assert.Equal(SystemFonts.DefaultFont, theme.GetFont("UNKNOWN"));
            Assert.Equal(new Size(3, 2), theme.GetImage("checkbox").Size);
            Assert.Null(theme.GetImage("no.such.image"));
        }

        [Fact]
        public void EvalComputesWithPrecedenceFunctionsAndPropertyTokens()
        {
            // (3+4)^2 = 49 and 2*49 = 98; sqrt(16)/pow(2,1) = 4/2 = 2; 98-2 = 96, so ^ binds
            // tighter than *.
            Assert.Equal(96.0, EvalUtil.Eval("2 * (3 + 4) ^ 2 - sqrt(16) / pow(2, 1)"));
            // A leading minus is a sign, so -2 - 3 = -5.
            Assert.Equal(-5.0, EvalUtil.Eval("-2 - 3"));
            // $Width$ is read from the Size given, 6, so 6 * 2 = 12.
            Assert.Equal(12.0, EvalUtil.Eval("$Width$ * 2", new Size(6, 1)));
            // An unknown name, a wrong argument count or an unknown function gives
            // ArgumentException; an unclosed bracket gives FormatException.
            Assert.Throws<ArgumentException>(() => EvalUtil.Eval("2 * e"));
            Assert.Throws<ArgumentException>(() => EvalUtil.Eval("sqrt(1, 2)"));
            Assert.Throws<ArgumentException>(() => EvalUtil.Eval("log(2)"));
            Assert.Throws<FormatException>(() => EvalUtil.Eval("(1 + 2"));
        }

        /// <summary>
        /// Reading is declared as object, so a property path through it must use the type of the
        /// value it holds.
        /// </summary>
        public class Gauge { public object Reading { get; set; } }
        public class PpmReading { public double Value { get { return 503; } } }
        public class LelReading { public double Value { get { return 12.5; } } }

        [Fact]
        public void PropertyPathsFollowTheTypeOfEachValueOnTheirWay()
        {
            // Reading.Value resolves on PpmReading in one call and on LelReading in the other,
            // giving 503 and 12.5.
            Assert.Equal(503.0, PropertyUtil.GetPropertyValue(new Gauge { Reading = new PpmReading() }, "Reading.Value"));
            Assert.Equal(12.5, PropertyUtil.GetPropertyValue(new Gauge { Reading = new LelReading() }, "Reading.Value"));
        }

        [Fact]
        public void AnAudibleAlertAfterARepeatingOneHasPlayedOutOrIsRemovedPlaysAtOnce()
        {
            AlertManager alerts = NorlanorCore.Instance.AlertManager;
            alerts.RegisterAlert(new Alert { Name = "Repeating", Audible = true, MaxPlayCount = 2, PlayIntervalSeconds = 2 });
            // Calls the private timer tick handler directly, as the timer would, so the Repeating
            // alert moves on without waiting out its interval.
            typeof(AlertManager).GetMethod("currentAudibleOnlyTimer_Tick", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(alerts, new object[] { null, EventArgs.Empty });

            Alert next = new Alert { Name = "Next", Audible = true, MaxPlayCount = 2, PlayIntervalSeconds = 2 };
            alerts.RegisterAlert(next);
            // Next becomes the current audible alert as soon as it is registered.
            Assert.Same(next, alerts.CurrentAudibleOnlyAlert);
            Alert queued = new Alert { Name = "Queued", Audible = true, MaxPlayCount = 2, PlayIntervalSeconds = 2 };
            alerts.RegisterAlert(queued);
            // Removing the current alert by id moves the queued one up at once; Queued is then
            // removed so the manager is left clear.
            alerts.RemoveAlertById(next.Id);
            Assert.Same(queued, alerts.CurrentAudibleOnlyAlert);
            alerts.RemoveAlertByName("Queued");

            // A silent alert shown in place of a repeating audible one leaves it no plays.
            alerts.CurrentAlert = new Alert { Name = "Loud", State = "ConfirmMessage", Audible = true, MaxPlayCount = 3, PlayIntervalSeconds = 2 };
            alerts.CurrentAlert = new Alert { Name = "Quiet", State = "ConfirmMessage" };
            // The private count of remaining plays for the replaced audible alert must now be 0.
            Assert.Equal(0, typeof(AlertManager).GetField("_currentUI_AudioPlaysRemaining", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .GetValue(alerts));
            // Clears the current alert for the other tests.
            alerts.CurrentAlert = null;
        }

        [Fact]
        public void SecondInstanceOfTheProgramReturnsAtOnce()
        {
            // The program's build output, four folders up from the test application path.
            string exe = Path.GetFullPath(Path.Combine(NorlanorCore.Instance.EnvironmentManager.AppPath,
                "../../../../010_SiteFIDMonitor/src/bin/Debug/SiteFID_Monitor.exe"));
            // Holds the mutex the program checks, so the started copy sees another instance; a
            // non-zero handle means the mutex was created.
            Assert.NotEqual(0, PInvoke.CreateMutex(IntPtr.Zero, true, "SiteFID_Monitor"));

            using (Process second = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false }))
            {
                // Waits up to 30 seconds; a copy still running is killed before the assert fails,
                // so no process is left behind.
                bool exited = second.WaitForExit(30000);
                if (!exited)
                    second.Kill();
                Assert.True(exited);
            }
        }
    }
}
