/*
 * Tests the program's jobs and services by setting their public fields and calling Start, then
 * reading back states, errors and files under the program data folders. Much of the state is
 * static and shared between tests: SiteEventService.SiteList, UserSettingsService.Settings,
 * FIDService.CurrentScan and FIDService.BackgroundOffsetPPM. Tests set what they need and reset
 * what later tests depend on. SaveInstant applies a measurement to FIDService.CurrentScan, so a
 * test sets CurrentScan before calling it. Tests that write masters use site names built from a
 * new Guid, so masters left by earlier runs do not change the states they expect.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using SiteFID_Monitor;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The rules the program's jobs rest on, through its own jobs and services. Data goes to the
    /// program data folders under the test host.
    /// </summary>
    public class SiteFIDMonitorTests
    {
        /// <summary>
        /// Runs before every test, because xUnit builds a new instance of the class for each one.
        /// </summary>
        public SiteFIDMonitorTests()
        {
            TestApp.Load();
        }

        /// <summary>
        /// UseIntegrated is set, which is why validation asks for at least one grid. Every grid
        /// gets a team with ID "2" and name "Team 1", the pair the site-list test compares against
        /// after loading.
        /// </summary>
        static Site NewSite(string id, string name, params string[] gridIDs)
        {
            Site site = new Site();
            site.ID = id;
            site.Name = name;
            site.UseIntegrated = true;
            foreach (string gridID in gridIDs)
            {
                SiteGrid grid = new SiteGrid();
                grid.ID = gridID;
                grid.SiteTeam.ID = "2";
                grid.SiteTeam.Name = "Team 1";
                site.SiteGrids.Add(grid);
            }
            return site;
        }

        static SiteEventHeader NewHeader(Site site, string eventCode)
        {
            SiteEventHeader header = new SiteEventHeader();
            header.Site = site;
            header.Event = eventCode;
            // A fixed day with a monthly type fixes the period number, which appears as the
            // Monthly_3 part of the master names asserted later.
            header.PeriodObject = new PeriodObject(new DateTime(2026, 3, 10), PeriodObject.PeriodObjectType.Monthly);
            return header;
        }

        /// <summary>
        /// The job applies the measurement to FIDService.CurrentScan. The same object is returned
        /// so tests can check identity with Assert.Same and set fields such as Comment after the
        /// save.
        /// </summary>
        static Measurement SaveInstant(double ppm, double lat, double lon)
        {
            Measurement m = new Measurement();
            m.PPM = ppm;
            m.Lat = lat;
            m.Lon = lon;
            m.TimeStamp = DateTime.Now;
            SaveIntegratedInstantMeasurementJob job = new SaveIntegratedInstantMeasurementJob();
            job.InstantMeasurement = m;
            job.Start();
            return m;
        }

        [Fact]
        public void SitesSaveWithTheirGridsAndTeamsAndLoadBack()
        {
            // Deleting the site list file before loading keeps sites saved by earlier tests out of
            // this one.
            File.Delete(SiteEventService.siteListFileObject.FullName);
            SiteEventService.LoadSiteList();
            Site site = SiteEventService.CreateSite();
            site.Name = "North Hill";
            // The grid is cloned from a helper site, so it carries the helper's team pair.
            site.SiteGrids.Add((SiteGrid)NewSite("x", "x", "G1").SiteGrids[0].Clone());
            SiteEventService.AddSite(site);

            // Reloading reads the list back from the file, so the assertions check what AddSite
            // wrote.
            SiteEventService.LoadSiteList();

            Site loaded = SiteEventService.SiteList.Find(s => s.Name == "North Hill");
            Assert.Equal("G1", loaded.SiteGrids[0].ID);
            Assert.Equal(new SiteTeam { ID = "2", Name = "Team 1" }, loaded.SiteGrids[0].SiteTeam);
            // A team named "All" comes first after loading, although the test adds no such team.
            Assert.Equal("All", loaded.SiteTeams[0].Name);
            Assert.True(Directory.Exists(loaded.MapDirectory));
        }

        [Fact]
        public void SiteValidationWantsAnIDANameUniqueAmongSitesAndAGrid()
        {
            File.Delete(SiteEventService.siteListFileObject.FullName);
            SiteEventService.LoadSiteList();
            SiteEventService.AddSite(NewSite("7", "East Cell", "A"));
            ValidateSiteJob job = new ValidateSiteJob();

            // Each key is the ValidationError expected for its site, and "" means the site is
            // valid. "east cell" differs from the saved "East Cell" only by case, so the name
            // check ignores case.
            var cases = new Dictionary<string, Site> {
                { "MSG.SiteIDRequired", NewSite("", "West", "A") },
                { "MSG.SiteIDDuplicate", NewSite("7", "West", "A") },
                { "MSG.SiteNameDuplicate", NewSite("8", "east cell", "A") },
                { "MSG.IntegratedSiteNeedsAtLeastOneGrid", NewSite("8", "West") },
                { "", NewSite("8", "West", "A") } };
            foreach (var c in cases)
            {
                job.Site = c.Value;
                job.Start();
                Assert.Equal(c.Key, job.ValidationError);
            }

            // Editing a site may keep its own ID and name.
            job.IsEditExisting = true;
            // Editing with OriginalSite set to the same ID and name must not report either one as
            // a duplicate of the site itself.
            job.OriginalSite = job.Site = NewSite("7", "East Cell", "A");
            job.Start();
            Assert.Equal("", job.ValidationError);
        }

        [Fact]
        public void UserSettingsSaveAndLoadBack()
        {
            UserSettingsService.Settings.Integrated_SampleRate_Seconds = 7;
            UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress = "127.0.0.1";
            UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort = 2101;
            UserSettingsService.Settings.SiteGlobalConfig.LastUser = new User("ann");
            // Save followed by Load round-trips through the settings file, and Load replaces
            // Settings, so loaded is read only afterwards.
            UserSettingsService.Save();

            UserSettingsService.Load();

            UserSettings loaded = UserSettingsService.Settings;
            Assert.Equal(7, loaded.Integrated_SampleRate_Seconds);
            Assert.Equal("127.0.0.1", loaded.DefaultGNSSContact.NtripServerAddress);
            Assert.Equal(2101, loaded.DefaultGNSSContact.NtripServerPort);
            Assert.Equal("ann", loaded.SiteGlobalConfig.LastUser.NameLast);

            // The settings screens edit a clone: a last-used sensor keeps its name there.
            loaded.LastUsedSiteFIDSensorBTAddress = "001122334401";
            loaded.LastUsedSiteFIDSensorBTName = "SiteFID 1001";
            Assert.Equal("SiteFID 1001", ((UserSettings)loaded.Clone()).LastUsedSiteFIDSensorBTName);

            // A corrupt file gives the defaults, and the next save writes over it.
            File.WriteAllText(SiteMasterData.ProgramDataDirectory + Path.DirectorySeparatorChar + "UserSettings.xml", "<UserSettings><");
            UserSettingsService.Load();
            // The expected value comes from a new UserSettings, so the assertion checks the
            // defaults without hard-coding them.
            Assert.Equal(new UserSettings().Integrated_SampleRate_Seconds, UserSettingsService.Settings.Integrated_SampleRate_Seconds);
            UserSettingsService.Settings.Integrated_SampleRate_Seconds = 7;
            UserSettingsService.Save();
            UserSettingsService.Load();
            Assert.Equal(7, UserSettingsService.Settings.Integrated_SampleRate_Seconds);
        }

        [Fact]
        public void InstantReadingsExceedAtTheSiteLevelPlusTheBackgroundOffsetAndFollowUpsFillTheirPoints()
        {
            Site site = NewSite("1", "North Hill", "G1");
            // The threshold is the level plus the offset: 500 + 3 = 503. So 502.9 is below it, 503
            // counts as an exceedance (the bound is inclusive), and double.MinValue does not.
            site.Instantaneous_ExceedanceLevel_PPM = 500;
            FIDService.BackgroundOffsetPPM = 3;
            FIDService.CurrentScan = new IntegratedScan { SiteEventHeader = NewHeader(site, "Init") };

            SaveInstant(502.9, 45.0, -75.0);
            Measurement high = SaveInstant(503, 45.001, -75.001);
            SaveInstant(double.MinValue, 45.002, -75.002);

            List<ExceedancePoint> points = FIDService.CurrentScan.SiteEventHeader.ExceedancePoints;
            Assert.Equal(503, FIDService.InstantExceedancePPM);
            Assert.Single(points);
            // The point keeps the same Measurement object that was saved, not a copy of it.
            Assert.Same(high, points[0].Initial);
            Assert.Equal("2", points[0].ID);

            // The follow-up header takes the scan information of the initial one and is then
            // cleared for a follow-up, so its exceedance points come from the initial scan.
            SiteEventHeader followUp = NewHeader(site, "1-10D");
            followUp.CopyScanRelatedInformation(FIDService.CurrentScan.SiteEventHeader);
            followUp.ClearForFollowUp();
            FIDService.CurrentScan = new IntegratedScan { SiteEventHeader = followUp };
            // This reading lies 0.00001 degrees from the high one and is filed into that point as
            // TenDay1; 12 is below 503, so it is not an exceedance.
            Measurement recheck = SaveInstant(12, 45.00101, -75.00101);

            Assert.Same(recheck, followUp.ExceedancePoints[0].TenDay1);
            Assert.False(recheck.IsExceedance);
            Assert.Same(recheck, followUp.ExceedancePoints[0].MostRecentMeasurement);
            // Resets the static offset to zero for later tests.
            FIDService.BackgroundOffsetPPM = 0;
        }

        [Fact]
        public void ScanSavesToItsPeriodsMasterAndAFollowUpLoadsItsExceedancesFromIt()
        {
            Site site = NewSite("1", "North Hill", "G1");
            SiteEventHeader init = NewHeader(site, "Init");
            IntegratedScan scan = new IntegratedScan { SiteEventHeader = init };
            // The integrated PPM becomes 30, the mean of 20 and 40, so the double.MinValue row is
            // left out of it.
            foreach (double ppm in new double[] { 20, 40, double.MinValue })
                scan.AddIntegratedMeasurement(new Measurement { PPM = ppm, ExceedancePPM = 25 });
            FIDService.CurrentScan = scan;
            SaveInstant(900, 45.0, -75.0);

            // The name is built from the site name with its space removed, the grid ID, the period
            // year, type and number, and the event code.
            Assert.Equal("MASTER_NorthHill_GRID_G1_2026_Monthly_3_Init", init.MasterFileName);
            Assert.Equal(30, scan.IntegratedPPM);
            scan.ToXML();
            // Clearing the current scan makes the load below work from the master written by
            // ToXML.
            FIDService.CurrentScan = null;

            LoadMasterScanJob job = new LoadMasterScanJob();
            // A new site with the same ID, name and grid, under a follow-up event, finds the
            // initial master of the same period.
            job.SiteEventHeader = NewHeader(NewSite("1", "North Hill", "G1"), "1-10D");
            job.Start();

            SiteEventHeader loaded = job.ScanMaster.SiteEventHeader;
            // The job fills its own header object instead of replacing it. The follow-up gets the
            // initial integrated PPM and the exceedance point but none of the integrated rows.
            Assert.Same(job.SiteEventHeader, loaded);
            Assert.Equal(30, loaded.InitialIntegratedPPM);
            Assert.Equal(900, loaded.ExceedancePoints[0].Initial.PPM);
            Assert.Empty(loaded.IntegratedMeasurements);
            // The reference file keeps the master's name with the follow-up event code and the
            // .exml extension.
            Assert.Equal("MASTER_NorthHill_GRID_G1_2026_Monthly_3_1-10D.exml", FIDService.InMemoryLoadedJob.LoadedReferenceFile.FileName);
            // FromXML gives null for a file that does not exist.
            Assert.Null(IntegratedScan.FromXML(IntegratedScan.MasterFileDirectory + "/missing.exml"));
        }

        [Fact]
        public void PeriodsShowTheirQuarterOrMonthAndKeepItThroughXml()
        {
            // A day in the eleventh month falls in quarter 4. The long display puts two spaces
            // between the year and the period.
            PeriodObject period = new PeriodObject(new DateTime(2026, 11, 5), PeriodObject.PeriodObjectType.Quarterly);
            Assert.Equal("2026  Q-4", period.PeriodDisplayStringLong);
            Assert.Equal(4, period.PeriodValue);

            // Changing to monthly turns the period value into the month number; the month name
            // comes from the "MMMM" format in the current culture.
            period.ChangePeriodType(PeriodObject.PeriodObjectType.Monthly);
            Assert.Equal(11, period.PeriodValue);
            Assert.Equal("2026  " + new DateTime(2026, 11, 1).ToString("MMMM"), period.PeriodDisplayStringLong);

            XmlSerializer serializer = new XmlSerializer(typeof(PeriodObject));
            StringWriter xml = new StringWriter();
            serializer.Serialize(xml, period);
            PeriodObject back = (PeriodObject)serializer.Deserialize(new StringReader(xml.ToString()));
            // The object read back must equal the one serialized, so type and value both survive
            // the XML.
            Assert.Equal(period, back);
        }

        [Fact]
        public void RefusedKeysLeaveTheLicenceCheckAtNoLicenceWithTheKeyKept()
        {
            // Neither key is accepted. Both leave the state at NoLicense, keep the key as entered
            // and leave it not validated.
            foreach (string key in new string[] { "", "ABCDEFGHIJKL" })
            {
                UserSettingsService.Settings.LicenseKey = key;
                CheckLicense check = new CheckLicense();
                check.Start();

                Assert.Equal("NoLicense", check.State);
                Assert.Equal(key, check.TempLicenseData.LicenseKey);
                Assert.False(check.TempLicenseData.LicenseValidated);
            }
        }

        [Fact]
        public void MapLayerValidationWantsADescriptionAndAFile()
        {
            ValidateMapLayerJob job = new ValidateMapLayerJob();
            // Each missing field gives its own message and state Fail; with both fields filled the
            // error is "" and the state is Save.
            var cases = new Dictionary<string, SiteMap> {
                { "MSG.SiteMapDescriptionRequired", new SiteMap { FileName = "cell.job" } },
                { "MSG.SiteMapFileNameRequired", new SiteMap { Description = "Cells" } },
                { "", new SiteMap { Description = "Cells", FileName = "cell.job" } } };
            foreach (var c in cases)
            {
                job.TempMap = c.Value;
                job.Start();
                Assert.Equal(c.Key, job.ValidationError);
                Assert.Equal(c.Key == "" ? "Save" : "Fail", job.State);
            }
        }

        [Fact]
        public void CalibrationCountsFromTheNewestVerificationFileOfTheSensor()
        {
            // CalibrationFileOutOfDateHours_Warn is 24, so a file recorded 30 hours ago is out of
            // date and one recorded 2 hours ago is not.
            UserSettingsService.Settings.SensorBTAddress = "00C0FFEE0001";
            UserSettingsService.Settings.CalibrationFileOutOfDateHours_Warn = 24;
            string directory = CalibrationSummary.ExportFileDirectory;
            // Removing this sensor's earlier files makes the first Start find none, which gives
            // NoFile.
            foreach (string old in Directory.GetFiles(directory, "VERIFICATION_00C0FFEE0001_*"))
                File.Delete(old);
            LoadCalibrationDataJob job = new LoadCalibrationDataJob { SiteEventHeader = new SiteEventHeader() };

            job.Start();
            Assert.Equal("NoFile", job.State);

            string file = Path.Combine(directory, "VERIFICATION_00C0FFEE0001_2026_01_01_10_00.csv");
            // A single summary line carries the sensor address and its recorded time in the fourth
            // field.
            File.WriteAllText(file, "VERIFICATION SUMMARY,ann,00C0FFEE0001," + DateTime.Now.AddHours(-30).ToString("yyyy-MM-dd HH:mm:ss") + ",1.0,5\n");
            job.Start();
            Assert.Equal("OutOfDate", job.State);

            // The second file is later both by name and by recorded time, and it is the one the
            // header ends up naming.
            File.WriteAllText(Path.Combine(directory, "VERIFICATION_00C0FFEE0001_2026_01_02_10_00.csv"), "VERIFICATION SUMMARY,ann,00C0FFEE0001," + DateTime.Now.AddHours(-2).ToString("yyyy-MM-dd HH:mm:ss") + ",1.0,5\n");
            job.Start();
            Assert.Equal("Done", job.State);
            Assert.Equal("VERIFICATION_00C0FFEE0001_2026_01_02_10_00.csv", job.SiteEventHeader.CalibrationFileName);
        }

        [Fact]
        public void MasterScanStatesWarnOfAnExistingInitialAndRefuseAFollowUpWithoutOne()
        {
            // A Guid in the name means no master of this site exists yet, so a follow-up has
            // nothing to load from.
            Site site = NewSite("5", "West Cell " + Guid.NewGuid().ToString("N"), "A");
            LoadMasterScanJob followUp = new LoadMasterScanJob { SiteEventHeader = NewHeader(site, "1-10D") };
            followUp.Start();
            Assert.Equal("ERROR_FollowUp_NoMaster", followUp.State);

            LoadMasterScanJob init = new LoadMasterScanJob { SiteEventHeader = NewHeader(site, "Init") };
            init.Start();
            Assert.Equal("Done", init.State);
            // Once the initial master is written, another initial load for the same site and
            // period gets a warning instead of Done.
            init.ScanMaster.ToXML();
            LoadMasterScanJob again = new LoadMasterScanJob { SiteEventHeader = NewHeader(site, "Init") };
            again.Start();
            Assert.Equal("WARN_Init_MasterExists", again.State);
        }

        [Fact]
        public void TheNextScanOverTheMasterInMemoryTakesTheSetUpsHeaderAndAPointCheckStartsWithNoRowsOfTheLast()
        {
            Site site = NewSite("7", "Memory Cell " + Guid.NewGuid().ToString("N"), "A");
            foreach (string eventCode in new string[] { "Init", "PC" })
            {
                LoadMasterScanJob first = new LoadMasterScanJob { SiteEventHeader = NewHeader(site, eventCode) };
                first.Start();
                // SetIntegratedScanJob makes this master the current scan, so the next load of the
                // same site and event finds it in memory.
                new SetIntegratedScanJob { ScanMaster = first.ScanMaster }.Start();
                first.ScanMaster.AddIntegratedMeasurement(new Measurement { PPM = 30, ExceedancePPM = 25 });
                first.ScanMaster.ToXML();

                LoadMasterScanJob next = new LoadMasterScanJob { SiteEventHeader = NewHeader(site, eventCode) };
                next.Start();
                Assert.Same(next.SiteEventHeader, next.ScanMaster.SiteEventHeader);
                // The next Init load keeps the one row added above, while the PC load starts with
                // no rows.
                Assert.Equal(eventCode == "Init" ? 1 : 0, next.SiteEventHeader.IntegratedMeasurements.Count);
            }
            // Clears the shared current scan for later tests.
            FIDService.CurrentScan = null;
        }

        [Fact]
        public void PeriodExportFindsTheSavedMasterByNameAndEndsTheCsvWithTheChecksumOfWhatPrecedesIt()
        {
            Site site = NewSite("6", "East Cell " + Guid.NewGuid().ToString("N"), "A");
            IntegratedScan scan = new IntegratedScan { SiteEventHeader = NewHeader(site, "Init") };
            scan.AddIntegratedMeasurement(new Measurement { PPM = 30, ExceedancePPM = 25 });
            FIDService.CurrentScan = scan;
            // The comment contains markup characters and is set after the save; the scan holds the
            // same object, so the comment still reaches ToXML and the exports.
            SaveInstant(901.5, 45.0, -75.0).Comment = "Vent <3> & crack";
            scan.ToXML();
            FIDService.CurrentScan = null;

            ExportView view = new ExportView(Norlanor.NorlanorCore.Instance.EnvironmentManager.BlueprintPath + "export.fbp");
            view.SiteEventHeader = NewHeader(site, "Init");
            view.SiteEventHeader.SelectedMasterDataFileExportFormat = "CSV";
            // The same label, site name plus the long period value in parentheses, is used as the
            // output file stem and passed as the selector to the export.
            string period = site.Name + " (" + view.SiteEventHeader.PeriodObject.PeriodDisplayStringLongValue + ")";
            view.OutputFileName = period + ".CSV";
            Assert.True(view.ExportMasterDataFilesToSingleExportFile(period));

            byte[] file = File.ReadAllBytes(IntegratedScan.ExportFileDirectory + "/" + view.OutputFileName);
            string text = System.Text.Encoding.Default.GetString(file);
            // end is the offset just after "\nChecksum,". It works as a byte count because every
            // character in this file is single-byte ASCII.
            int end = text.LastIndexOf("\nChecksum,") + "\nChecksum,".Length;
            Assert.Contains("901.5", text);
            string sum = Convert.ToBase64String(System.Security.Cryptography.MD5.Create().ComputeHash(file, 0, end));
            // The text after "\nChecksum," must be exactly the Base64 MD5 of all bytes before it,
            // with nothing after the checksum.
            Assert.Equal(sum, text.Substring(end));

            // The workbook and the KML keep a comment with markup characters as its text.
            foreach (string format in new string[] { "XML", "KML" })
            {
                view.SiteEventHeader.SelectedMasterDataFileExportFormat = format;
                view.OutputFileName = period + "." + format;
                Assert.True(view.ExportMasterDataFilesToSingleExportFile(period));
                System.Xml.XmlDocument document = new System.Xml.XmlDocument();
                document.Load(IntegratedScan.ExportFileDirectory + "/" + view.OutputFileName);
                Assert.Contains("Vent <3> & crack", document.InnerText);
            }
        }
        [Fact]
        public void TheNextScanOpensOnTheLastUsedSiteEventAndGridWithTheGridsTeam()
        {
            Site site = NewSite(Guid.NewGuid().ToString("N"), "West Cell", "A", "B");
            site.SiteGrids[1].SiteTeam = new SiteTeam { ID = "3", Name = "Team 2" };
            // The site is added straight to the shared list, and the finally block removes it even
            // if an assertion fails.
            SiteEventService.SiteList.Add(site);
            try
            {
                SiteEventHeader used = NewHeader(site, "1-10D");
                used.SiteGrid = site.SiteGrids[1];
                // The used header picks grid B, whose team was changed to "Team 2" above.
                new SaveLastUsedScanSettingsJob { SiteEventHeader = used }.Start();

                NewSiteEventHeaderJob next = new NewSiteEventHeaderJob();
                next.Start();
                Assert.Same(site, next.SiteEventHeader.Site);
                Assert.Equal("1-10D", next.SiteEventHeader.Event);
                Assert.Same(site.SiteGrids[1], next.SiteEventHeader.SiteGrid);
                // The team comes from the chosen grid and not from the site's first grid.
                Assert.Equal("Team 2", next.SiteEventHeader.SiteTeam.Name);
            }
            finally
            {
                SiteEventService.SiteList.Remove(site);
            }
        }

        [Fact]
        public void LayersShownOrHiddenOnTheCopyOfTheScansSiteSaveTheCopyOnlyWhenOneChanged()
        {
            Site site = NewSite(Guid.NewGuid().ToString("N"), "Layer test", "A");
            site.SiteMaps.Add(new SiteMap { FileName = "base.csv", IsActive = true });
            SiteEventService.SiteList.Add(site);
            try
            {
                Site copy = (Site)site.Clone();
                // With no layer changed, the original object stays in the list.
                new MapView_Preview_UpdateSiteMapLayersJob { Site = copy, OriginalSite = site }.Start();
                Assert.Contains(site, SiteEventService.SiteList);

                // After a layer is hidden, the copy takes the original's place in the list.
                copy.SiteMaps[0].IsActive = false;
                new MapView_Preview_UpdateSiteMapLayersJob { Site = copy, OriginalSite = site }.Start();
                Assert.Contains(copy, SiteEventService.SiteList);
                Assert.DoesNotContain(site, SiteEventService.SiteList);
            }
            finally
            {
                // Removing by ID cleans up whichever of the two objects ended up in the list.
                SiteEventService.SiteList.RemoveAll(s => s.ID == site.ID);
            }
        }

        [Fact]
        public void AMasterOfAnEarlierPeriodIsListedAndExportsAloneWithItsChecksum()
        {
            Site site = NewSite("8", "Old Cell " + Guid.NewGuid().ToString("N"), "A");
            SiteEventHeader header = NewHeader(site, "Init");
            // A new PeriodObject with only the header's year and number set gives a name ending in
            // Quarterly, so that is the default type.
            header.PeriodObject = new PeriodObject();
            header.PeriodYear = 2025;
            header.PeriodNumber = 2;
            IntegratedScan scan = new IntegratedScan { SiteEventHeader = header };
            scan.AddIntegratedMeasurement(new Measurement { PPM = 31.5, ExceedancePPM = 25 });
            scan.ToXML();

            string master = header.MasterFileName + ".exml";
            Assert.EndsWith("_2025_Quarterly_2_Init.exml", master);
            // The master appears among the file names offered from the map folder, although its
            // period is not the one that NewHeader uses.
            Assert.Contains(master, SiteEventService.AvailableMasterDataFileNamesFromMapFolder.ConvertAll(c => c.Text));

            ExportView view = new ExportView(Norlanor.NorlanorCore.Instance.EnvironmentManager.BlueprintPath + "export.fbp");
            view.SiteEventHeader = NewHeader(site, "Init");
            view.SiteEventHeader.SelectedMasterDataFileExportFormat = "CSV";
            view.OutputFileName = master.Replace(".exml", ".CSV");
            // Passing the master's file name as the selector exports that one master, even though
            // the view's header is in another period.
            Assert.True(view.ExportMasterDataFilesToSingleExportFile(master));
            string text = File.ReadAllText(IntegratedScan.ExportFileDirectory + "/" + view.OutputFileName);
            Assert.Contains("31.5", text);
            Assert.Contains("\nChecksum,", text);
        }

        [Fact]
        public void LegacyUpgradeWritesEachOldBackgroundRowOnItsOwnLineUnderTheNewLabel()
        {
            string folder = Path.Combine(Path.GetTempPath(), "Background" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, "BACKGROUND_1.csv");
            string[] row1 = new string[21], row2 = new string[21];
            for (int i = 0; i < 21; i++) { row1[i] = "a" + i; row2[i] = "b" + i; }
            // The file has an old header line and two rows of 21 fields each.
            File.WriteAllLines(file, new string[] { ",OPERATOR NAME,INSTRUMENT ID,X", string.Join(",", row1), string.Join(",", row2) });

            PopUp_WaitScreenLegacyUpgrade upgrade = new PopUp_WaitScreenLegacyUpgrade(Norlanor.NorlanorCore.Instance.EnvironmentManager.BlueprintPath + "legacyupgrade.fbp");
            // The upgrade method is private, so it is called through reflection on the folder.
            typeof(PopUp_WaitScreenLegacyUpgrade).GetMethod("ExtractAndUpgradeBackgroundFiles", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(upgrade, new object[] { folder });

            string[] lines = File.ReadAllLines(file);
            // The header becomes the new label, and each row is reordered as fields 4, 0, 2, 12,
            // then 5 to 11 and 13 to 20, then five N/A, then 1 and 3. That makes 4 + 7 + 8 + 5 + 2
            // = 26 fields.
            Assert.Equal(new string[] { BackgroundSummary.CSV_Label,
                "a4,a0,a2,a12,a5,a6,a7,a8,a9,a10,a11,a13,a14,a15,a16,a17,a18,a19,a20,N/A,N/A,N/A,N/A,N/A,a1,a3",
                "b4,b0,b2,b12,b5,b6,b7,b8,b9,b10,b11,b13,b14,b15,b16,b17,b18,b19,b20,N/A,N/A,N/A,N/A,N/A,b1,b3" }, lines);
        }
    }
}
