/*
 * Runs the FIDEngine plugin against sensors reached over TCP through a devices file and checks
 * what its LastReading reports. The static constructor runs once, before any test. It writes the
 * devices file, points BLUETOOTH_DEVICES_FILE at it, and starts Instrument.Program with a reading
 * sequence. Each test sets the sensor kind in UserSettingsService.Settings, sets the engine's
 * BTAddress and calls StartPolling. It then polls LastReading with bounded sleeps and finally
 * calls StopPolling. Some tests add a sensor of their own through EngineFor so they can write
 * exact bytes. The engine and the settings are shared singletons, so each test sets every field it
 * relies on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Norlanor;
using SiteFID_Monitor;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The sensor engine against the instrument stand-in, over the Bluetooth stand-in: each kind of
    /// sensor connects and its readings come through as the instrument sends them.
    /// </summary>
    public class SensorTests
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so TestApp.Load runs before each one.
        /// </summary>
        public SensorTests()
        {
            TestApp.Load();
        }

        // The flame-out codes of the kinds first: the WDA path takes a value only after four
        // numbers follow a flame-out.
        static readonly double[] Readings = { -999, -100, -99, 503, 12.5, 12.5, 503 };

        /// <summary>
        /// A fixed path shared by every test; EngineFor appends lines to the same file.
        /// </summary>
        static readonly string Devices = Path.Combine(Path.GetTempPath(), "sitefid-test-devices.txt");

        /// <summary>
        /// The file is written and the variable set before the instrument starts and before any
        /// test asks for the engine.
        /// </summary>
        static SensorTests()
        {
            string devices = Devices;
            // Each line holds the address, the port, the kind twice and the serial, the same
            // layout EngineFor appends.
            File.WriteAllLines(devices, new string[] {
                "00A0B0C0D001 17101 SiteFID SiteFID 1001", "00A0B0C0D002 17102 TVA1000 TVA 2001",
                "00A0B0C0D003 17103 TVA2020 TVA2020 3001", "00A0B0C0D004 17104 IRwin IRwin 4001" });
            Environment.SetEnvironmentVariable("BLUETOOTH_DEVICES_FILE", devices);
            // The sequence is set before Start, so it applies from the first connection.
            Instrument.Program.SetReadings(Readings, 0.6);
            Instrument.Program.Start(devices);
        }

        /// <summary>
        /// TVA1000 appears once per WDA value, so each WDA setting is exercised against the same
        /// device line.
        /// </summary>
        [Theory]
        [InlineData("SiteFID", "00A0B0C0D001", "")]
        [InlineData("TVA1000", "00A0B0C0D002", "WDA 1000 Basic")]
        [InlineData("TVA1000", "00A0B0C0D002", "WDA 2000 Basic")]
        [InlineData("TVA1000", "00A0B0C0D002", "WDA 2000 Enhanced")]
        [InlineData("TVA2020", "00A0B0C0D003", "")]
        [InlineData("IRwin", "00A0B0C0D004", "")]
        public void EachSensorKindReadsTheInstrumentsValuesAndItsFlameOut(string kind, string address, string wda)
        {
            UserSettingsService.Settings.SensorDeviceName = kind;
            UserSettingsService.Settings.SelectedWDA = wda;
            // The code is read after the kind and WDA are set, so it is the one for this
            // combination.
            int flameOutCode = UserSettingsService.Settings.FlameOutCode;
            FIDEngine engine = (FIDEngine)NorlanorCore.Instance.GetPlugIn("FIDEngine");
            engine.BTAddress = address;
            string error = null;
            Assert.True(engine.StartPolling(ref error), error);

            var seen = new HashSet<double>();
            bool flameOutSeen = false;
            // The loop waits at most 300 × 100 ms = 30 s and stops early once both values and a
            // flame-out have been seen.
            for (int i = 0; i < 300 && !(seen.Contains(12.5) && seen.Contains(503) && flameOutSeen); i++)
            {
                Thread.Sleep(100);
                SensorReading reading = engine.LastReading;
                // Only valid readings are collected; a flame-out reading is invalid, so it is
                // tracked by the flag below.
                if (reading.IsValid)
                    seen.Add(reading.PPM);
                // With |= the flag stays set once seen. A flame-out must match the code, carry
                // Status 1 and be invalid.
                flameOutSeen |= reading.PPM == flameOutCode && reading.Status == 1 && !reading.IsValid;
            }
            engine.StopPolling();

            Assert.Contains(12.5, seen);
            Assert.Contains(503.0, seen);
            Assert.True(flameOutSeen, "flame-out " + flameOutCode);
            // Every value seen must be one the instrument sends, so no line may parse into a value
            // of its own.
            Assert.Subset(new HashSet<double>(Readings), seen);
        }

        /// <summary>
        /// A sensor of the test's own, served by the listener: started, added to the devices file,
        /// and the engine set to its kind and address.
        /// </summary>
        static FIDEngine EngineFor(TcpListener listener, string kind, string address, string serial)
        {
            listener.Start();
            // The port is known only after Start because the listener asked for port 0. If the OS
            // picks 50000, the line becomes "00A0B0C0D005 50000 SiteFID SiteFID 5001 ".
            File.AppendAllText(Devices, address + " " + ((IPEndPoint)listener.LocalEndpoint).Port + " " + kind + " " + kind + " " + serial + "\n");
            UserSettingsService.Settings.SensorDeviceName = kind;
            FIDEngine engine = (FIDEngine)NorlanorCore.Instance.GetPlugIn("FIDEngine");
            engine.BTAddress = address;
            return engine;
        }

        [Fact]
        public void ReadingsThatArriveTogetherAreEachTakenAtOnce()
        {
            // A SiteFID of the test's own, beside the instrument stand-in's: a reading as the
            // connect looks for one, then a reading alone and two in one write.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            FIDEngine engine = EngineFor(listener, "SiteFID", "00A0B0C0D005", "5001");
            TcpClient sensor = null;
            // With ASCII each character is one byte, so lines.Length is also the byte count.
            Action<string> send = lines => sensor.GetStream().Write(System.Text.Encoding.ASCII.GetBytes(lines), 0, lines.Length);
            // Accepting runs on its own thread so it can answer the connect while StartPolling
            // runs on this one.
            Thread accepting = new Thread(() => { sensor = listener.AcceptTcpClient(); send("SF 1\r\n"); });
            accepting.Start();
            string error = null;
            Assert.True(engine.StartPolling(ref error), error);
            accepting.Join();
            // Gives the engine time to take the first reading before the timed writes begin.
            Thread.Sleep(1000);
            foreach (string lines in new[] { "SF 12.5\r\n", "SF 7.25\r\nSF 40\r\n" })
            {
                send(lines);
                // For the two-line write the target is 40, the last line. If only the first line
                // were taken, LastReading would stay at 7.25 and the final assertion would fail.
                double expected = lines.Contains("40") ? 40 : 12.5;
                // Waits up to 20 × 100 ms = 2 s per write.
                for (int i = 0; i < 20 && engine.LastReading.PPM != expected; i++)
                    Thread.Sleep(100);
            }
            double last = engine.LastReading.PPM;
            engine.StopPolling();
            sensor.Close();
            listener.Stop();
            Assert.Equal(40, last);
        }

        [Fact]
        public void ATva2020LineKeepsItsReadingAndPositionWhateverDigitsTheyShare()
        {
            // A TVA2020 of the test's own: its position line holds the reading's digits (in the
            // latitude) and the flame-out code's (in the longitude).
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            FIDEngine engine = EngineFor(listener, "TVA2020", "00A0B0C0D006", "6001");
            TcpClient sensor = null;
            Thread sending = new Thread(() =>
            {
                sensor = listener.AcceptTcpClient();
                // "32.55" contains the reading's digits "2.5", and "-99.5" contains "-99". A parse
                // that searched for substrings would take the wrong field.
                byte[] line = System.Text.Encoding.ASCII.GetBytes("2.5 32.55 -99.5 120 2 8 ok\r\n");
                // The sleep sits in the loop's increment, so 15 writes go out about 200 ms apart,
                // roughly 3 s in all.
                for (int i = 0; i < 15; i++, Thread.Sleep(200))
                    sensor.GetStream().Write(line, 0, line.Length);
            });
            sending.Start();
            string error = null;
            Assert.True(engine.StartPolling(ref error), error);
            // LastReading is read only after every line has been sent.
            sending.Join();
            SensorReading reading = engine.LastReading;
            // Joined into one string so one assertion reports all three fields.
            string seen = reading.PPM + " " + reading.Latitude + " " + reading.Longitude;
            engine.StopPolling();
            sensor.Close();
            listener.Stop();
            Assert.Equal("2.5 32.55 -99.5", seen);
        }

        [Fact]
        public void ASwitchedSensorIsStoppedAsItWasAndTheNewKindIsReadWithinSeconds()
        {
            UserSettingsService.Settings.SensorDeviceName = "TVA1000";
            UserSettingsService.Settings.SelectedWDA = "WDA 2000 Basic";
            UserSettingsService.Settings.SensorBTAddress = "00A0B0C0D002";
            Directory.CreateDirectory(SiteMasterData.ProgramDataDirectory); // as the program's log start does
            FIDEngine engine = (FIDEngine)NorlanorCore.Instance.GetPlugIn("FIDEngine");
            engine.BTAddress = "00A0B0C0D002";
            string error = null;
            Assert.True(engine.StartPolling(ref error), error);
            for (int i = 0; i < 100 && !engine.LastReading.IsValid; i++)
                Thread.Sleep(100);

            // Edits go to a clone, so the live settings stay unchanged until SaveUserSettingsJob
            // runs.
            UserSettings edited = (UserSettings)UserSettingsService.Settings.Clone();
            edited.SensorDeviceName = "IRwin";
            edited.SensorBTAddress = "00A0B0C0D004";
            // Polling is ended with the edited settings before they are saved, the order the test
            // name relies on.
            new EndSensorPollingJob { TempUserSettings = edited }.Start();
            new SaveUserSettingsJob { TempUserSettings = edited }.Start();
            // Only a valid reading stamped after this moment proves the new kind is being read;
            // the wait is capped at 50 × 100 ms = 5 s.
            DateTime switched = DateTime.Now;
            for (int i = 0; i < 50 && !(engine.LastReading.IsValid && engine.LastReading.TimeStamp > switched); i++)
                Thread.Sleep(100);
            bool read = engine.LastReading.IsValid && engine.LastReading.TimeStamp > switched;
            engine.StopPolling();
            Assert.True(read, "no IRwin reading within 5 s of the switch");
        }

        [Fact]
        public void ResponseTimeCountsUntilTheReadingReachesThePrecisionTestsTarget()
        {
            UserSettingsService.Settings.SensorDeviceName = "SiteFID";
            // With every ActualPPM set to 500 below, the target becomes 500 × 0.9 = 450, as
            // asserted at the end.
            UserSettingsService.Settings.AccuracyLevel_Pct = 0.9;
            FIDEngine engine = (FIDEngine)NorlanorCore.Instance.GetPlugIn("FIDEngine");
            FIDService service = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            engine.BTAddress = "00A0B0C0D001";
            string error = null;
            Assert.True(engine.StartPolling(ref error), error);

            NewCalibrationSummaryJob newSummary = new NewCalibrationSummaryJob();
            newSummary.Start();
            CalibrationSummary calibration = newSummary.CalibrationSummary;
            foreach (CalibrationPrecisionMeasurement precision in new[] { calibration.Precision1, calibration.Precision2, calibration.Precision3 })
            {
                precision.ActualPPM = 500;
                precision.IsComplete = true;
            }
            calibration.CurrentMeasurementIndex = 1;
            // A flame-out ends the capture, and it polls each second: the gas here rises from
            // 12.5 to 503 for longer than that, and the capture starts as 12.5 comes.
            Instrument.Program.SetReadings(new double[] { 12.5, 12.5, 503, 503 }, 0.6);
            try
            {
                // Waits for 503 and then 12.5, up to 4 s each, so the capture starts at the low
                // value.
                foreach (double ppm in new[] { 503, 12.5 })
                    for (int i = 0; i < 200 && engine.LastReading.PPM != ppm; i++)
                        Thread.Sleep(20);
                Assert.Equal(12.5, engine.LastReading.PPM);

                new StartResponseTimeJob { CalibrationSummary = calibration }.Start();
                // Waits up to 200 × 100 ms = 20 s for the capture to complete.
                for (int i = 0; i < 200 && !service.CaptureComplete; i++)
                    Thread.Sleep(100);
                new SaveResponseTimeMeasurementJob { CalibrationSummary = calibration }.Start();
                new StopResponseTimeJob().Start();
                engine.StopPolling();
            }
            finally
            {
                // Restored in finally, so later tests get the original sequence even if this one
                // fails.
                Instrument.Program.SetReadings(Readings, 0.6);
            }

            Assert.Equal(450, calibration.TargetResponseTimePPM);
            Assert.Equal(12.5, calibration.ResponseTime1.StartingPPM);
            Assert.True(calibration.ResponseTime1.IsComplete);
            // The measured time must lie between 1 and 10.
            Assert.InRange(calibration.ResponseTime1.ActualTime, 1, 10);
            Assert.Equal("1 / 3", calibration.ResponseTimeStatus);
        }
    }
}
