/*
 * Tests Brimeto.LandSurveyMobile.Common on a desktop machine. The tests cover device model and
 * registry keys, data paths, language pack paths, wildcard matching, the simple XML readers, the
 * history buffer, and objects named across processes. The last test runs python3 children. One
 * holds the file lock behind the local service's mutex. The other adds to the file behind a named
 * semaphore. Each checks that this process sees the other's action.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using Brimeto.LandSurveyMobile.Common;
using Xunit;

namespace CSharpTests
{
    public class LandSurveyMobileCommonTests
    {
        [Fact]
        public void OffTheDeviceTheModelIsDesktopWithTheEmulatorKeys()
        {
            Assert.Equal(DeviceModel.Desktop, MobileDeviceProperties.DeviceModel);
            Assert.False(MobileDeviceProperties.IsCEDevice);
            // Off a Windows CE device the version keys fall under the emulator's path.
            Assert.Equal(@"Software\Brimeto\Brimeto Access Emulator 2013.00\Brimeto Access", VersionRegistry.VersionSpecific_BrimetoAccessKey());
            Assert.Equal(@"Software\Brimeto\Brimeto Access Emulator 2013.00\Brimeto Mobile", VersionRegistry.VersionSpecific_BrimetoMobileKey());

            // On the desktop the user is kept per user, and the data folder is the root plus it.
            GeneralSurveyPaths.SetGeneralSurveyDataDirectory("surveyor");
            Assert.Equal(GeneralSurveyPaths.BrimetoAccessRootFolder + "surveyor", GeneralSurveyPaths.GeneralSurveyDataDirectory);
        }

        [Fact]
        public void ALanguagePackIsLookedForBesideItsAssembly()
        {
            string assemblyPath = typeof(LandSurveyMobileCommonTests).Assembly.Location;
            // The pack is "<language>.<assembly file name>" in the assembly's own folder; with the
            // language "de" it would be de.CSharpTests.dll beside CSharpTests.dll.
            Assert.Equal(Path.Combine(Path.GetDirectoryName(assemblyPath), LanguageSetting.Language + ".CSharpTests.dll"),
                LanguageSetting.AssemblyPath(typeof(LandSurveyMobileCommonTests).Assembly, null));
        }

        [Fact]
        public void WildcardsMatchCharactersAndPathComponents()
        {
            // Matching ignores case, and "*" may cover several characters.
            Assert.True(Wildcard.Match("*.JOB", "site1.job"));
            Assert.True(Wildcard.Match("s?te*1", "site_A1"));
            // "?" is exactly one character and the whole name must match, so "sites" has one
            // character too many.
            Assert.False(Wildcard.Match("s?te", "sites"));
            // In a path, "*" stands for one component, and a trailing slash still matches.
            Assert.True(Wildcard.PathMatch("data/*/maps", "data/site1/maps/"));
            Assert.False(Wildcard.PathMatch("data/*/maps", "data/site1/points"));
        }

        [Fact]
        public void SimpleXmlParserNamesElementsAttributesAndRepeats()
        {
            SimpleXmlParser parser = new SimpleXmlParser(
                "<Result><Table Id='7'><Row><Cell>a</Cell></Row><Row><Cell>b</Cell></Row></Table></Result>");
            // Dots walk into child elements and ":" names an attribute of the last one.
            Assert.Equal("7", parser["Result.Table:Id"]);
            Assert.Equal(2, parser.Count("Result.Table.Row"));
            // "[]" marks the repeated element; the index 1 picks the second Row, whose Cell is
            // "b".
            Assert.Equal("b", parser["Result.Table.Row[].Cell", 1]);
            Assert.Equal("none", parser.Get("Result.Missing", "none"));
            Assert.Equal("a", parser.InnerNodes("Result.Table.Row[]", 0)["Cell"]);
            // The indexer throws on a missing path, whereas Get returns the given default.
            Assert.Throws<System.Collections.Generic.KeyNotFoundException>(() => parser["Result.Missing"]);
        }

        [Fact]
        public void AttributeListReadsARequestAndOverwritesKeys()
        {
            byte[] request = Encoding.UTF8.GetBytes("<Request Service='Logging' Action='AppendToLog'><Payload><text>hi</text></Payload></Request>");
            AttributeList list = new AttributeList(request, 0, request.Length);
            Assert.Equal("Logging", list["Service"]);
            // InnerXml is the content inside Payload, without the Payload tags.
            Assert.Equal("<text>hi</text>", list.InnerXml);
            // Adding an existing key replaces its value, and the value is stored as its text, so 5
            // becomes "5".
            list.Add("Action", 5);
            Assert.Equal("5", list["Action"]);
            Assert.Empty(new AttributeList(Encoding.UTF8.GetBytes("<Reply A='1'/>"), 0, 14));
        }

        [Fact]
        public void HistoryKeepsTheNewestLinesAndSorts()
        {
            History history = new History();
            for (int i = 0; i < 251; i++)
                history.Add("line", i.ToString("000"));
            // Only the newest 200 of 251 lines are kept. The first kept line is number 51, so its
            // details are "051".
            Assert.Equal(200, history.Lines.Count);
            Assert.Equal("051", history.Lines[0].details);

            history.Add("b", "x");
            history.Add("a", "y");
            // Sorting by action puts "a" ahead of the "b" and "line" entries.
            history.Sort(History.Line.CompareBy.Action);
            Assert.Equal("a", history.Lines[0].action);
        }

        [Fact]
        public void NamedObjectsAreSharedWithOtherProcesses()
        {
            // Another process holding the local service's mutex means the service runs.
            Assert.False(SurveyLocalServiceQuery.LocalServicesIsRunning);
            string mutexFile = Path.Combine(Path.GetTempPath(), "SurveyLocalServiceRunningMutex.mutex");
            // The child locks the first byte of the mutex file and prints "locked". The flush is
            // needed so that ReadLine returns while the lock is still held.
            using (Process holder = Python("import fcntl,time; f=open(r'" + mutexFile + "','a+'); fcntl.lockf(f, fcntl.LOCK_EX, 1, 0); print('locked', flush=True); time.sleep(5)"))
            {
                // Waiting for that line ensures the lock is held before the check.
                holder.StandardOutput.ReadLine();
                Assert.True(SurveyLocalServiceQuery.LocalServicesIsRunning);
                holder.Kill();
            }

            // A count another process adds to a named semaphore reaches its event counter.
            int notified = 0;
            CrossProcessEventCounter counter = new CrossProcessEventCounter("TestEventCounter");
            // The event comes from the counter's own thread, so the total is added atomically.
            counter.CountIncremented += delegate(object sender, int delta) { Interlocked.Add(ref notified, delta); };
            counter.Start(50);
            // Gives the counter time to create the count file, which the child opens with r+ and
            // so needs to exist.
            Thread.Sleep(200);
            string countFile = Path.Combine(Path.GetTempPath(), "TestEventCounter.semaphore");
            // The child adds 2 to the number in the file under the same byte lock, and the counter
            // should report it as a delta of 2.
            using (Process incrementer = Python("import fcntl; f=open(r'" + countFile + "','r+'); fcntl.lockf(f, fcntl.LOCK_EX, 1, 0); n=int(f.read()); f.seek(0); f.truncate(); f.write(str(n+2)); f.flush()"))
                incrementer.WaitForExit();
            Thread.Sleep(300);
            counter.Close();
            Assert.Equal(2, notified);
        }

        private static Process Python(string script)
        {
            // The script goes inside double quotes, so it may use only single quotes, as both
            // scripts do. Output redirection needs UseShellExecute off.
            ProcessStartInfo start = new ProcessStartInfo("python3", "-c \"" + script + "\"");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            return Process.Start(start);
        }
    }
}
