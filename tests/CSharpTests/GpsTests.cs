/*
 * Tests the path from a position file through PositionService and FIDService to a scan's
 * breadcrumbs, and the grid coordinates FastMapService computes from a site's coordinate file. A
 * further test writes a zone chosen from the shipped coordinate database as a site's file. The
 * constructor loads the test application again before each test, since xUnit builds one instance
 * per test.
 */
using System;
using System.IO;
using System.Threading;
using Norlanor;
using SiteFID_Monitor;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// Positions from a position file through the GPS stand-in, breadcrumbs of a scan, and grid
    /// coordinates from a site's coordinate file.
    /// </summary>
    public class GpsTests
    {
        public GpsTests()
        {
            TestApp.Load();
        }

        [Fact]
        public void ScanRecordsABreadcrumbForEachMoveOfMoreThanFiveMetres()
        {
            string positions = Path.Combine(Path.GetTempPath(), "sitefid-test-positions.txt");
            // The second fix is about 1 m from the first, the third about 111 m.
            File.WriteAllLines(positions, new string[] { "45.0 -75.0 70 3 1.2 1.8 2.1 9", "45.00001 -75.0 70 3 1.2 1.8 2.1 9", "45.001 -75.0 70 3 1.2 1.8 2.1 9" });
            Environment.SetEnvironmentVariable("GPS_POSITIONS_FILE", positions);
            PositionService position = new PositionService();
            // No engine runs until ConfigurePlugIn starts one.
            Assert.Equal(CultureManager.GetString("GPS_STATUS.NO_ENGINE"), position.Status);
            position.ConfigurePlugIn();
            FIDService service = new FIDService();
            FIDService.CurrentScan = new IntegratedScan { SiteEventHeader = new SiteEventHeader(), IsRunning = true };
            // Breadcrumbs are sampled every 200 ms once tracking is switched on.
            service.PositionTrackingInterval = 200;

            service.TrackPositionBreadcrumbs = true;
            var crumbs = FIDService.CurrentScan.SiteEventHeader.PositionBreadcrumbs;
            // Waits at most 150 × 100 ms = 15 s for the two breadcrumbs expected.
            for (int i = 0; i < 150 && crumbs.Count < 2; i++)
                Thread.Sleep(100);
            Assert.Equal(CultureManager.GetString("GPS_STATUS.3DFIX"), position.Status);
            service.TrackPositionBreadcrumbs = false;
            position.StopPlugIn();

            Assert.Equal(45.0, crumbs[0].Lat);
            // The 1 m move is below the 5 m threshold, so the second breadcrumb is the 111 m fix.
            Assert.Equal(45.001, crumbs[1].Lat);
            Assert.True(crumbs[0].IsStartPoint);
            // Switching tracking off marks the last breadcrumb as the stop point.
            Assert.True(crumbs[crumbs.Count - 1].IsStopPoint);
            // HDOP is kept as the text of the fifth field, "1.2".
            Assert.Equal("1.2", crumbs[1].HDOP);
            // A 0.001° change in latitude is about 111.2 m.
            Assert.InRange(PositionService.CalcDistance(45.0, -75.0, 45.001, -75.0), 111.0, 111.5);
        }

        [Fact]
        public void GridCoordinatesComeFromTheSitesCoordinateFileOrAreScaledDegreesInDemoMode()
        {
            new FastMapService();
            Site site = new Site { ID = "9", Name = "Grid test " + Guid.NewGuid().ToString("N") };
            double easting = 0, northing = 0;

            File.WriteAllText(site.MapDirectory + "UTM18N.dat", "UTM;UTM18N;UTM zone 18 North;WGS 1984");
            FastMapService.CurrentSite = site;
            FastMapService.TransformFromWGS84(45.0, -75.0, ref easting, ref northing);
            // Longitude -75° is the central meridian of UTM zone 18, so easting is the 500000 m
            // false easting.
            Assert.Equal(500000, easting, 1);
            Assert.Equal(4982950.4, northing, 1);
            FastMapService.TransformFromWGS84(0, 0, ref easting, ref northing);
            Assert.Equal(0, easting);

            File.Delete(site.MapDirectory + "UTM18N.dat");
            File.WriteAllText(site.MapDirectory + "LATLON.dat", "");
            // Assigning the site again makes FastMapService pick up the changed coordinate file.
            FastMapService.CurrentSite = site;
            FastMapService.TransformFromWGS84(45.5, -75.25, ref easting, ref northing);
            // In LATLON mode the grid values are degrees × 10^6. For example, -75.25 gives
            // -75250000 and 45.5 gives 45500000.
            Assert.Equal(-75250000, easting, 3);
            Assert.Equal(45500000, northing, 3);
        }

        [Fact]
        public void ZonePickedFromTheShippedDatabaseBecomesTheSitesOnlyCoordinateFile()
        {
            Site site = new Site { ID = "8", Name = "Zone test " + Guid.NewGuid().ToString("N") };
            File.WriteAllText(site.MapDirectory + "LATLON.dat", "");
            CoordinateSystemJob list = new CoordinateSystemJob { Action = "List" };
            // "List" loads the shipped systems and zones into list.CoordinateSystem, whose
            // selection the Write job below uses.
            list.Start();
            CoordinateSystem coords = list.CoordinateSystem;
            coords.SelectedSystemRecord = coords.SystemList.Find(s => s.Name == "UTM");
            // The second UTM zone in the list is expected to be 18 North, as the file name and
            // zone name checked below show.
            coords.SelectedZoneRecord = coords.ZoneList[1];
            new CoordinateSystemJob { Action = "Write", Site = site }.Start();

            // Writing removes the site's LATLON.dat, leaving the new zone file as its only .dat
            // file.
            Assert.Equal(new string[] { site.MapDirectory + "UTM18N.dat" }, Directory.GetFiles(site.MapDirectory, "*.dat"));
            CoordinateSystem loaded = new CoordinateSystem { CoordinateDatFile = new PFT.Site.ExternalFileReference(site.MapDirectory + "UTM18N.dat", "COORDINATE SYSTEM") };
            loaded.ExtractCoordinateSystemRecords();
            Assert.Equal("UTM zone 18 North", loaded.SelectedZoneRecord.Name);
            new FastMapService();
            FastMapService.CurrentSite = site;
            double easting = 0, northing = 0;
            FastMapService.TransformFromWGS84(45.0, -75.0, ref easting, ref northing);
            // The written file alone must give the same zone-18 easting as the hand-written one in
            // the test above.
            Assert.Equal(500000, easting, 1);
        }
    }
}
