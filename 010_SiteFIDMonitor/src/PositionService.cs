/*
 * Provides the device position to the rest of the program through static members of
 * PositionService, which forward position reads to one shared source object, currentGPSPosition.
 * The source starts as ENGPosition. It opens the Windows Mobile GPS engine and a background thread
 * refreshes a snapshot every two seconds. The first call to ConnectToExternalCorrectionSource or
 * StartPostProcessing replaces it with PFTPosition. That source drives the PFT toolkit receiver,
 * gets positions through COM connection-point events, streams NTRIP corrections and writes SSF
 * files. Both sources drop fixes whose GPS time repeats and turn HDOP into a signal level from -1
 * to 4, while helper methods measure distance to a target and format coordinates as degrees,
 * minutes and seconds.
 */
using Norlanor;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;

using ENG.GPS.WM;
using PFTGPSReceiver;
using PFTSSFWriter;
using PFTCoordinateTransformer;
using PFTConverters;


using Norlanor.Forms;
using Microsoft.WindowsMobile.Status;
using System.Reflection;
using System.Windows.Forms;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The instance members satisfy INorlanorPlugIn and edit GNSS contact settings. Most position
    /// members are static, so any code can read them without holding a reference to the plug-in.
    /// </summary>
    public class PositionService : INorlanorPlugIn, IDisposable
    {
        #region Plugin Start and Configuration methods

        public const int SECOND_IN_HOUR = 3600;// 60 * 60;
        /// <summary>
        /// Converts degrees to milliarcseconds: 3600 arcseconds per degree times 1000. At ±180
        /// degrees the product is 648,000,000, which still fits the int that CalcDistance stores it
        /// in.
        /// </summary>
        public const int DEGREE_TO_MSEC_ARC = 3600000; // 3.6 * 10^6;
        /// <summary>
        /// Converts radians to milliarcseconds and equals 180/π × DEGREE_TO_MSEC_ARC. CalcDistance
        /// divides by it to turn a latitude in milliarcseconds back into radians for the cosine.
        /// </summary>
        public const double R2MAS = 2.06264806247096e+08;

        public static bool OnNomad = true;

        public static string DebugLatLongFile = @"\ProSEM Data\Debug\LatLong.txt";
        /// <summary>
        /// 1000.0 lies outside any valid latitude or longitude and marks "no override". When the
        /// polling thread finds DebugLatLongFile, it stores the file's first two lines in these two
        /// fields. ENGPosition's Lat, Lon and DMS readers then return them instead of the engine
        /// values for as long as they differ from 1000.0.
        /// </summary>
        public static double testLatitude = 1000.0;
        public static double testLongitude = 1000.0;

        public static double m_ConversionFactor = 1.0;

        /// <summary>
        /// The single source that every static reader forwards to. The constructor replaces it with
        /// an ENGPosition and UseGNSSReceiver replaces it with a PFTPosition. Readers look it up on
        /// each call, so a swap takes effect on the next read.
        /// </summary>
        public static RuntimeGPSPosition currentGPSPosition;

        private static double m_targetLat;
        private static double m_targetLon;
        private static double m_targetMaxRadiusMeters;

        /// <summary>
        /// Each instance installs a new ENGPosition. ConfigurePlugIn must run afterwards to open
        /// the engine and start polling; until then the position readers return empty defaults and
        /// Status reports no engine.
        /// </summary>
        public PositionService()
        {
            currentGPSPosition = new ENGPosition();
        }

        public static double TargetLat
        {
            get { return m_targetLat; }
            set { m_targetLat = value; }
        }

        public static double TargetLon
        {
            get { return m_targetLon; }
            set { m_targetLon = value; }
        }

        public static double TargetMaxRadiusMeters
        {
            get { return m_targetMaxRadiusMeters; }
            set { m_targetMaxRadiusMeters = value; }
        }

        /// <summary>
        /// Distance in meters from the current position to the target. When no position is known,
        /// Lat and Lon read 0.0, so the distance is then measured from latitude 0, longitude 0.
        /// </summary>
        public static double MetersToTarget
        {
            get { return CalcDistance(Lat, Lon, m_targetLat, m_targetLon); }
        }

        public static bool InTargetRadius
        {
            // The test is inclusive, so a position exactly TargetMaxRadiusMeters away counts as
            // inside. With the radius left at its default of 0, only a distance of exactly 0
            // passes.
            get { return MetersToTarget <= m_targetMaxRadiusMeters; }
        }

        /// <summary>
        /// Flat-earth approximation. Both points are rounded to whole milliarcseconds and the
        /// latitude difference is scaled straight to meters. The longitude difference is first
        /// shrunk by the cosine of the first point's latitude, then scaled the same way. Example:
        /// points 0.001° apart in latitude differ by 3600 mas, giving 3600 × 0.03092 ≈ 111.3 m
        /// north and 0 east, so the result is about 111.3. Swapping the two points changes only
        /// which latitude feeds the cosine.
        /// </summary>
        public static double CalcDistance(double latDeg1, double lonDeg1, double latDeg2, double lonDeg2)
        {
            // Convert.ToInt32 rounds to the nearest integer, with ties going to the even
            // neighbour, so any detail finer than a milliarcsecond is dropped before subtracting.
            int lat1Mas = Convert.ToInt32(latDeg1 * DEGREE_TO_MSEC_ARC);
            int lon1Mas = Convert.ToInt32(lonDeg1 * DEGREE_TO_MSEC_ARC);
            int lat2Mas = Convert.ToInt32(latDeg2 * DEGREE_TO_MSEC_ARC);
            int lon2Mas = Convert.ToInt32(lonDeg2 * DEGREE_TO_MSEC_ARC);

            double northMeters = (lat1Mas - lat2Mas) * 0.03092;
            double lat1Rad = Convert.ToDouble(lat1Mas) / R2MAS;
            // Meridians converge away from the equator. At 60° the cosine is 0.5, so one
            // milliarcsecond of longitude counts as about 0.0155 m instead of 0.03092 m.
            double eastMeters = (lon1Mas - lon2Mas) * Math.Cos(lat1Rad) * 0.03092;

            // The sum of squares is narrowed to float before the square root, which keeps about
            // seven significant digits. At a distance of 10 km the resulting error is still far
            // below a meter.
            return Math.Sqrt(Convert.ToSingle(northMeters * northMeters + eastMeters * eastMeters));
        }

        public static bool IsPositionValid
        {
            get { return currentGPSPosition.IsPositionValid(); }
        }

        public static double Lat
        {
            get { return currentGPSPosition.Lat(); }
        }

        public static double Lon
        {
            get { return currentGPSPosition.Lon(); }
        }

        public static double Elevation
        {
            get { return currentGPSPosition.Elevation(); }
        }

        public static string LatDegMinSec
        {
            get { return currentGPSPosition.LatDegMinSec(); }
        }

        public static string LonDegMinSec
        {
            get { return currentGPSPosition.LonDegMinSec(); }
        }

        public string Status
        {
            get { return currentGPSPosition.Status(); }
        }

        public static string SatsUsed
        {
            get { return currentGPSPosition.SatsUsed(); }
        }

        public int SatsViewed
        {
            get { return currentGPSPosition.SatsViewed(); }
        }

        public static string UTC_String
        {
            get { return currentGPSPosition.UTC_String(); }
        }

        /// <summary>
        /// 0 means no fix. The meaning of the other values depends on the active source: 2 and 3
        /// are 2D and 3D with ENGPosition, but real-time float and code corrected with PFTPosition.
        /// </summary>
        public static int Fix
        {
            get { return currentGPSPosition.Fix(); }
        }

        /// <summary>
        /// Depending on the active source, this reads as "has a 2D or 3D fix" or as "has corrected
        /// positions". Fix is read twice, and with PFTPosition each read can update its
        /// last-solution state and play an audio cue.
        /// </summary>
        public static bool IsFloatingOrFixed
        {
            get { return IsPositionValid && (Fix == 2 || Fix == 3); }
        }

        public static bool Has3DFix
        {
            get { return currentGPSPosition.Has3DFix(); }
        }

        /// <summary>
        /// Level from -1 to 4, derived from HDOP by the active source; -1 means the receiver or
        /// engine is not delivering data.
        /// </summary>
        public static int GPSSignal
        {
            get { return currentGPSPosition.GPSSignal(); }
        }

        public static string HDOP
        {
            get { return currentGPSPosition.HDOP(); }
        }

        public static string VDOP
        {
            get { return currentGPSPosition.VDOP(); }
        }

        public static string PDOP
        {
            get { return currentGPSPosition.PDOP(); }
        }

        /// <summary>
        /// Splits the magnitude into whole degrees, whole minutes and decimal seconds, then appends
        /// a hemisphere letter chosen from the sign. Example: -33.5 with IsLat true becomes S, 33
        /// degrees, 0.5 × 60 = 30 minutes and 0 seconds, giving 33º30'0.0000" S. Degrees and
        /// minutes get at least two digits and seconds four decimals. Zero counts as N or E.
        /// </summary>
        public static string ToDegMinSec(double doubleDegrees, bool IsLat)
        {
            int degrees = 0;
            int minutes = 0;
            double seconds = 0.0;
            double decimalMinutes = 0.0;
            double fractionMinutes = 0.0;
            string hemisphere = null;

            if (doubleDegrees >= 0.0)
            {
                hemisphere = IsLat ? "N" : "E";
            }
            else
            {
                doubleDegrees *= -1.0;
                hemisphere = IsLat ? "S" : "W";
            }

            degrees = Convert.ToInt32(Math.Floor(doubleDegrees));
            decimalMinutes = (doubleDegrees - Convert.ToDouble(degrees)) * 60.0;
            minutes = Convert.ToInt32(Math.Floor(decimalMinutes));
            fractionMinutes = decimalMinutes - Convert.ToDouble(minutes);
            seconds = fractionMinutes * 60.0;

            return degrees.ToString("#00") + "º" + minutes.ToString("#00") + "'" + seconds.ToString("#0.0000") + "\" " + hemisphere;
        }

        /// <summary>
        /// RTK corrections and post-processing (SSF logging) are done by the GNSS receiver of the
        /// PFT toolkit: the first request configures it and makes it the position source.
        /// </summary>
        private static void UseGNSSReceiver()
        {
            // The swap runs only once; later calls find a PFTPosition already in place. The engine
            // source is stopped first, which asks its polling thread to end and waits up to two
            // seconds. Only then is the toolkit receiver created and configured.
            if (!(currentGPSPosition is PFTPosition))
            {
                currentGPSPosition.StopPlugin();
                currentGPSPosition = new PFTPosition();
                currentGPSPosition.ConfigurePlugIn();
            }
        }

        /// <summary>
        /// Only this method and StartPostProcessing switch to the toolkit receiver. The disconnect,
        /// sourcetable and stop calls below go to whichever source is current, so while ENGPosition
        /// is active they return false.
        /// </summary>
        public static bool ConnectToExternalCorrectionSource()
        {
            UseGNSSReceiver();
            return currentGPSPosition.ConnectToExternalCorrectionSource();
        }

        public static bool DisconnectExternalCorrectionSource()
        {
            return currentGPSPosition.DisconnectExternalCorrectionSource();
        }

        public static bool LookupSourcetable()
        {
            return currentGPSPosition.LookupSourcetable();
        }

        public static bool StreamingCorrections
        {
            get { return currentGPSPosition.StreamingCorrections(); }
        }

        public static bool StartPostProcessing()
        {
            UseGNSSReceiver();
            return currentGPSPosition.StartPostProcessing();
        }

        public static bool StopPostProcessing()
        {
            return currentGPSPosition.StopPostProcessing();
        }

        /// <summary>
        /// These settings properties read and write UserSettingsService.Settings.DefaultGNSSContact
        /// directly. PFTPosition reads the same fields when it connects to NTRIP or starts an SSF
        /// file, so changes take effect on the next such call.
        /// </summary>
        public string SSFFileLocation
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation; }
            set { UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation = value; }
        }

        public string BaseType
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.BaseType; }
            set { UserSettingsService.Settings.DefaultGNSSContact.BaseType = value; }
        }

        public string NtripMountPoint
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.NtripMountPoint; }
            set { UserSettingsService.Settings.DefaultGNSSContact.NtripMountPoint = value; }
        }

        public string NtripServerAddress
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress; }
            set { UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress = value; }
        }

        public int NtripServerPort
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort; }
            set { UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort = value; }
        }

        public string NtripUsername
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.NtripUsername; }
            set { UserSettingsService.Settings.DefaultGNSSContact.NtripUsername = value; }
        }

        public string NtripServerPassword
        {
            get { return UserSettingsService.Settings.DefaultGNSSContact.NtripServerPassword; }
            set { UserSettingsService.Settings.DefaultGNSSContact.NtripServerPassword = value; }
        }

        /// <summary>
        /// With ENGPosition this value is the parsed HDOP; with PFTPosition it is the toolkit's
        /// estimated accuracy. What the number means therefore depends on the active source.
        /// </summary>
        public static double GPSAccuracy
        {
            get { return currentGPSPosition.GPSAccuracy(); }
        }

        public static double ConversionFactor
        {
            get { return m_ConversionFactor; }
            set { m_ConversionFactor = value; }
        }

        public static bool IsSSFFileInProgress
        {
            get { return currentGPSPosition.IsSSFFileInProgress(); }
        }

        /// <summary>
        /// Configures whichever source is current. It always reports success, because configuring a
        /// source returns no result.
        /// </summary>
        public bool ConfigurePlugIn()
        {
            currentGPSPosition.ConfigurePlugIn();
            return true;
        }

        public string PlugInKey { get; set; }

        /// <summary>
        /// Nothing to start here: ConfigurePlugIn already opens the source and begins polling or
        /// tracking.
        /// </summary>
        public bool StartPlugIn()
        {
            return true;
        }

        /// <summary>
        /// Stops the current source. For PFTPosition that means unhooking its event sinks and
        /// disconnecting any correction stream.
        /// </summary>
        public bool StopPlugIn()
        {
            currentGPSPosition.StopPlugin();
            return true;
        }

        public void StartEngine()
        {
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// Base source with neutral answers: coordinates of 0.0, an unknown status, zero
        /// satellites, a signal of -1, and false from every correction and post-processing call.
        /// IsPositionValid returns true here, and both subclasses override it.
        /// </summary>
        public class RuntimeGPSPosition
        {
            public virtual bool IsPositionValid() { return true; }
            public virtual double Lat() { return 0.0; }
            public virtual double Lon() { return 0.0; }
            public virtual double Elevation() { return 0.0; }
            public virtual string LatDegMinSec() { return "not available"; }
            public virtual string LonDegMinSec() { return "not available"; }

            public virtual string Status() { return CultureManager.GetString("GPS_STATUS.UNKNOWN"); }
            public virtual string SatsUsed() { return "not available"; }
            public virtual int SatsViewed() { return 0; }
            public virtual string UTC_String() { return "N/A"; }
            public virtual int Fix() { return 0; }
            public virtual bool Has3DFix() { return false; }
            public virtual string HDOP() { return "N/A"; }
            public virtual string VDOP() { return "N/A"; }
            public virtual string PDOP() { return "N/A"; }
            public virtual int GPSSignal() { return -1; }

            public virtual bool ConnectToExternalCorrectionSource() { return false; }
            public virtual bool DisconnectExternalCorrectionSource() { return false; }
            public virtual bool LookupSourcetable() { return false; }
            public virtual bool StreamingCorrections() { return false; }

            public virtual bool StartPostProcessing() { return false; }
            public virtual bool StopPostProcessing() { return false; }
            public virtual bool IsSSFFileInProgress() { return false; }

            public virtual double GPSAccuracy() { return 0.0; }

            public virtual void ConfigurePlugIn() { }
            public virtual void StopPlugin() { }
        }


        /// <summary>
        /// Source backed by the ENG Windows Mobile GPS engine. A background thread copies the
        /// latest engine position into a static snapshot every two seconds. The position readers
        /// copy that reference into a local first, so a null written by the thread mid-call cannot
        /// slip between a check and the read that follows it.
        /// </summary>
        public class ENGPosition : RuntimeGPSPosition
        {
            /// <summary>
            /// Signal level written by the polling thread. -1 means the engine is closed or polling
            /// has stopped, 0 means no usable fix, and 4 is the best HDOP band.
            /// </summary>
            public int m_gpsSignal;
            private static ENG.GPS.WM.GpsPosition m_currentPosition;

            private Thread m_pollingThread;
            private bool m_continuePolling = false;
            /// <summary>
            /// Signaled whenever no polling loop is running. It is created signaled, so StopPolling
            /// does not wait if polling never started.
            /// </summary>
            private ManualResetEvent m_evtPollingExited;

            public ENGPosition()
            {
                m_evtPollingExited = new ManualResetEvent(true);
            }

            /// <summary>
            /// The setter moves the device-state handler from the old engine to the new one.
            /// Replacing the engine therefore never leaves a handler attached to a discarded
            /// object.
            /// </summary>
            private Gps m_eng
            {
                get
                {
                    return withEventsField_m_eng;
                }

                set
                {
                    if (withEventsField_m_eng != null)
                    {
                        withEventsField_m_eng.GpsDeviceStateChanged -= new ENG.GPS.WM.GpsDeviceStateChangedEventHandler(m_eng_GpsDeviceStateChanged);
                    }
                    withEventsField_m_eng = value;
                    if (withEventsField_m_eng != null)
                    {
                        withEventsField_m_eng.GpsDeviceStateChanged += new ENG.GPS.WM.GpsDeviceStateChangedEventHandler(m_eng_GpsDeviceStateChanged);
                    }
                }
            }
        private Gps withEventsField_m_eng;

        private static void m_eng_GpsDeviceStateChanged(object sender, GpsDeviceStateChangedEventArgs args)
        {
            GpsServiceState gpsServiceState = args.DeviceState.DeviceState;
        }
        #region Polling to get position
        /// <summary>
        /// Starts the polling loop on a background thread, so it cannot keep the process alive. It
        /// runs at below-normal priority and carries a name that identifies it in a debugger.
        /// </summary>
        public void StartPolling()
            {
                m_continuePolling = true;
                m_pollingThread = new System.Threading.Thread(new System.Threading.ThreadStart(EnginePolling));
                m_pollingThread.IsBackground = true;
                m_pollingThread.Priority = System.Threading.ThreadPriority.BelowNormal;
                m_pollingThread.Name = "Position Service Polling Thread";
                m_pollingThread.Start();
            }

            /// <summary>
            /// Sets the signal to -1, asks the loop to exit and waits at most 2 seconds for it to
            /// do so. The snapshot is cleared once that wait ends, whether the event was signaled
            /// or the wait timed out.
            /// </summary>
            public void StopPolling()
            {
                m_gpsSignal = -1;
                m_continuePolling = false;

                m_evtPollingExited.WaitOne(2000, false);
                m_currentPosition = null;
            }

            /// <summary>
            /// Each pass reads the engine, drops repeated or untimed fixes, derives the signal
            /// level from HDOP and sleeps 2 seconds. Resetting the event first makes StopPolling
            /// wait for this loop to finish.
            /// </summary>
            private void EnginePolling()
            {
                m_evtPollingExited.Reset();
                DateTime LastGPSTime = DateTime.Now;

                // delay for the startup since we return back for the startup plugin to finish
                // This should end up losing one polling iteration
                System.Threading.Thread.Sleep(1000);

                while (m_continuePolling)
                {
                    if (m_eng.Opened)
                    {
                        try
                        {
                            // Exceptions from the engine read or from the debug file are
                            // swallowed, so a single failure does not end the loop.
                            m_currentPosition = m_eng.GetPosition();

                            // Debug override: when the file exists, its first line is parsed as
                            // latitude and its second as longitude. The file is read again on
                            // every poll. Deleting it does not reset the fields to 1000.0.
                            if (System.IO.File.Exists(DebugLatLongFile))
                            {
                                StreamReader sr = new StreamReader(DebugLatLongFile);
                                if (sr != null)
                                {
                                    testLatitude = Double.Parse(sr.ReadLine());
                                    testLongitude = Double.Parse(sr.ReadLine());
                                    sr.Close();
                                    sr.Dispose();
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }

                        if (m_currentPosition != null)
                        {
                            if (m_currentPosition.TimeValid)
                            {
                                // A position whose time equals the last processed time is dropped.
                                // Readers then see no position and the signal falls to 0 until the
                                // engine reports a newer time. LastGPSTime starts at DateTime.Now.
                                if (m_currentPosition.Time == LastGPSTime)
                                {
                                    // this time has already been processed so ignore it
                                    m_currentPosition = null;
                                }
                                else
                                {
                                    // update the new known GPS reported time
                                    LastGPSTime = m_currentPosition.Time;
                                }
                            }
                            else
                            {
                                // some other data is corrupt so just ignore it
                                m_currentPosition = null;
                            }
                        }

                        if (m_currentPosition != null)
                        {
                            FixType fix = m_currentPosition.PositionFixType;
                            int q = m_currentPosition.PositionFixQuality;
                            float HDOP = 0.0f;
                            HDOP = m_currentPosition.HorizontalDilutionOfPrecision;
                            // HDOP bands map to signal levels: 0 or below gives 0, under 4 gives
                            // 4, under 7 gives 3, under 9 gives 2, under 21 gives 1, and anything
                            // higher gives 0. Example: HDOP 5.2 fails the under-4 test and passes
                            // the under-7 test, so the level is 3.
                            if (HDOP <= 0.0) { m_gpsSignal = 0; }
                            else if (HDOP < 4) { m_gpsSignal = 4; }
                            else if (HDOP < 7) { m_gpsSignal = 3; }
                            else if (HDOP < 9) { m_gpsSignal = 2; }
                            else if (HDOP < 21) { m_gpsSignal = 1; }
                            else { m_gpsSignal = 0; }
                        }
                        else
                        {
                            m_gpsSignal = 0;
                        }
                    }
                    else
                    {
                        // With the engine closed, the snapshot is cleared and the signal is set to
                        // -1, the same value StopPolling leaves.
                        m_currentPosition = null;
                        m_gpsSignal = -1;
                    }

                    // Skips the final sleep once a stop has been requested, so the exit event is
                    // set sooner.
                    if (m_continuePolling)
                    {
                        System.Threading.Thread.Sleep(2000);
                    }
                }
                m_evtPollingExited.Set();
            }
            #endregion

            #region RuntimeGPSPosition methods
            /// <summary>
            /// A position is valid only when both coordinates are flagged valid and there is a 2D
            /// or 3D fix.
            /// </summary>
            public override bool IsPositionValid()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                return pos != null && pos.LatitudeValid && pos.LongitudeValid && this.Fix() > 0;
            }

            /// <summary>
            /// Returns the debug override when one is set, otherwise the engine latitude, or 0.0
            /// when no valid latitude is known. The override applies only while the engine itself
            /// reports a valid latitude.
            /// </summary>
            public override double Lat()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null  && pos.LatitudeValid)
                {
                    if (testLatitude != 1000.0)
                    {
                        return testLatitude;
                    }
                    else
                    {
                        return pos.Latitude;
                    }
                }
                return 0.0;
            }

            public override double Lon()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null && pos.LongitudeValid)
                {
                    if (testLongitude != 1000.0)
                    {
                        return testLongitude;
                    }
                    else
                    {
                        return pos.Longitude;
                    }
                }
                return 0.0;
            }

            /// <summary>
            /// Elevation has no debug override and gives the height above sea level, or 0.0 when
            /// the engine flags it as invalid.
            /// </summary>
            public override double Elevation()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null && pos.SeaLevelAltitudeValid)
                {
                    return pos.SeaLevelAltitude;
                }
                return 0.0;
            }

            public override string LatDegMinSec()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null && pos.LatitudeValid)
                {
                    if (testLatitude != 1000.0)
                        return ToDegMinSec(testLatitude, true);
                    return ToDegMinSec(pos.Latitude, true);
                }
                return "not available";
            }

            public override string LonDegMinSec()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null && pos.LongitudeValid)
                {
                    if (testLongitude != 1000.0)
                        return ToDegMinSec(testLongitude, false);
                    else
                        return ToDegMinSec(pos.Longitude, false);
                }
                return "not available";
            }

            /// <summary>
            /// Picks a localization key starting from the most basic failure: no engine, engine
            /// closed, no snapshot, no fix. After that it names the fix dimension. CultureManager
            /// turns the key into the displayed text.
            /// </summary>
            public override string Status()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                string gpsStr = null;

                if (m_eng == null)
                {
                    gpsStr = "GPS_STATUS.NO_ENGINE";
                }
                else if (m_eng.Opened == false)
                {
                    gpsStr = "GPS_STATUS.NOT_OPEN";
                }
                else if (pos == null)
                {
                    gpsStr = "GPS_STATUS.AQUIRING_FIX";
                }
                else if (pos.PositionFixType == FixType.NotAvailable)
                {
                    gpsStr = "GPS_STATUS.AQUIRING_FIX";
                }
                else if (pos.PositionFixType == FixType.TwoDimensional)
                {
                    gpsStr = "GPS_STATUS.2DFIX";
                }
                else if (pos.PositionFixType == FixType.ThreeDimensional)
                {
                    gpsStr = "GPS_STATUS.3DFIX";
                }
                else
                {
                    gpsStr = "GPS_STATUS.UNKNOWN";
                }

                return CultureManager.GetString(gpsStr);
            }

            public override string SatsUsed()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null && pos.SatelliteCountValid)
                {
                    return pos.SatelliteCount.ToString();
                }
                return "not available";
            }

            /// <summary>
            /// Asks the engine for a fresh position instead of using the snapshot. It can therefore
            /// report satellites in view between polls, and also when the snapshot was dropped as a
            /// repeat.
            /// </summary>
            public override int SatsViewed()
            {
                GpsPosition reply = m_eng.GetPosition();
                if( reply != null)
                {
                    return reply.SatellitesInViewCount;
                }

                return 0;
            }

            /// <summary>
            /// Uses a 12-hour clock with an AM/PM designator, so 14:05:09 becomes 02:05:09 PM. The
            /// designator text follows the current culture.
            /// </summary>
            public override string UTC_String()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null && pos.TimeValid)
                {
                    return pos.Time.ToString("yyyy-MM-dd hh:mm:ss tt");
                }
                return "N/A";
            }

            /// <summary>
            /// Maps the fix type to 0, 2 or 3. Any fix type not listed also yields 0, which makes
            /// IsPositionValid false.
            /// </summary>
            public override int Fix()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos == null)
                    return 0;
                else
                {
                    switch (pos.PositionFixType) {
                        case FixType.NotAvailable:
                            return 0;
                        case FixType.TwoDimensional:
                            return 2;
                        case FixType.ThreeDimensional:
                            return 3;
                    }
                }
                return 0;
            }

            public override bool Has3DFix()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                return pos != null && pos.PositionFixType == FixType.ThreeDimensional;
            }

            /// <summary>
            /// The DOP readers return the engine's number as text, or N/A when there is no
            /// snapshot. GPSAccuracy parses this HDOP text back into a number.
            /// </summary>
            public override string HDOP()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null)
                    return pos.HorizontalDilutionOfPrecision.ToString();
                return "N/A";
            }

            public override string VDOP()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null)
                    return pos.VerticalDilutionOfPrecision.ToString();
                return "N/A";
            }

            public override string PDOP()
            {
                ENG.GPS.WM.GpsPosition pos = m_currentPosition;
                if (pos != null)
                    return pos.PositionDilutionOfPrecision.ToString();
                return "N/A";
            }
            public override int GPSSignal()
            {
                return m_gpsSignal;
            }

            /// <summary>
            /// The ENG engine offers no correction or SSF support, so these calls answer false.
            /// PositionService swaps to PFTPosition before connecting corrections or starting a
            /// log.
            /// </summary>
            public override bool ConnectToExternalCorrectionSource()
            {
                return false;
            }

            public override bool DisconnectExternalCorrectionSource()
            {
                return false;
            }

            public override bool LookupSourcetable()
            {
                return false;
            }

            public override bool StreamingCorrections()
            {
                return false;
            }

            public override bool StartPostProcessing()
            {
                return false;
            }

            public override bool StopPostProcessing()
            {
                return false;
            }

            public override bool IsSSFFileInProgress()
            {
                return false;
            }

            /// <summary>
            /// Returns HDOP, not an accuracy in meters. N/A fails to parse, the exception is
            /// swallowed, and the result stays 0.0.
            /// </summary>
            public override double GPSAccuracy()
            {
                double current = 0.0;
                
                try
                {
                    current = Double.Parse(this.HDOP());
                }
                catch
                {
                }


                return current;
            }
            #endregion

            #region Configure and stop
            /// <summary>
            /// The engine must exist and be open before polling starts, because the loop reads
            /// m_eng.Opened on every pass.
            /// </summary>
            public override void ConfigurePlugIn()
            {
                m_eng = new Gps();
                m_eng.Open();
                StartPolling();
            }

            /// <summary>
            /// Polling is stopped first, so the thread is not reading the engine while it closes.
            /// </summary>
            public override void StopPlugin()
            {
                StopPolling();
                if (m_eng != null)
                {
                    m_eng.Close();
                }
            }
            #endregion

        }

        /// <summary>
        /// Source backed by the PFT toolkit GNSS receiver and SSF writer. The receiver pushes
        /// positions through COM connection-point events into ReceiverEvents, which updates static
        /// fields shared by every instance. The readers here also query the receiver for status,
        /// DOP and constellation data. This class also streams NTRIP corrections and writes SSF
        /// post-processing files.
        /// </summary>
        public class PFTPosition : RuntimeGPSPosition
        {
            /// <summary>
            /// Signal level written by ReceiverEvents.NewPosition; it is -1 while the receiver is
            /// not tracking.
            /// </summary>
            public static int m_gpsSignal = 0;
            private static PFTGPSReceiver.GPSPosition m_currentPositionPFToolKit;
            public static GPSReceiver gpsReceiver;
            public static SSFWriter ssfWriter;

            private CoordinateTransformer coordinateTransformer;
            private AngleUnitsConverter latLongConverter;
            private LengthUnitsConverter lengthConverter;
            private SpeedUnitsConverter speedConverter;

            /// <summary>
            /// Cookies returned by Advise in ConnectToEvents. DisconnectFromEvents needs them to
            /// call Unadvise on the same connection points.
            /// </summary>
            private int gpsReceiverEventsCookie;
            private int ssfWriterEventsCookie;
            private ReceiverEvents receiverEvents;
            private SSFWriterEvents ssfWriterReceiverEvents;

            public delegate void UpdateAccuracyText(string accuracy);
            public delegate void UpdateGPSStatusText(string status);

            /// <summary>
            /// Both delegates point at the empty methods below and are handed to ReceiverEvents in
            /// ConfigurePlugIn. NewGPSStatus invokes the status delegate.
            /// </summary>
            private UpdateAccuracyText updateAccuracy;
            private UpdateGPSStatusText updateGPSStatus;
            /// <summary>
            /// The last value returned by Fix. It lets Fix detect a change in solution type and
            /// play the matching audio cue.
            /// </summary>
            public int m_lastSolutionFixType = 0;
            public PFTPosition()
            {
                updateAccuracy += new UpdateAccuracyText(UpdateAccuracyTextDelegateMethod);
                updateGPSStatus += new UpdateGPSStatusText(UpdateGPSStatusTextDelegateMethod);
            }


            public void UpdateAccuracyTextDelegateMethod(string acc)
            {
                // do nothing here
            }

            public void UpdateGPSStatusTextDelegateMethod(string stat)
            {
                // do nothing here
            }

            public void UpdateGPSPositionDelegateMethod(string stat)
            {
                // do nothing here
            }

            /// <summary>
            /// COM event sink that ConnectToEvents registers with the receiver. The receiver calls
            /// these members as data arrives, and only NewGPSStatus and NewPosition act on it.
            /// </summary>
            public class ReceiverEvents : IGPSReceiverEvents
            {
                #region IGPSReceiverEvents Members
                public UpdateAccuracyText updateAccuracyDel;
                public UpdateGPSStatusText updateGpsStat;
                private DateTime PrevGPSTime = DateTime.Now;
                public void NewAntennaStatus(AntennaStatusCode StatusCode, string StatusString)
                {
                }

                public void NewBatteryLevel(BatteryLevel Level, double Voltage, double PercentageRemaining)
                {
                }

                public void NewConstellationInformation(GPSConstellation Constellation)
                {
                }

                public void NewCourseAndSpeed(double Course, double Speed)
                {
                }

                public void NewDGPSSource(DGPSStatusSource SourceType, string SourceString)
                {
                }

                public void NewDGPSStatus(DGPSStatusCode StatusCode, string StatusString)
                {
                }

                public void NewError(GPSReceiverErrorCode ErrorCode, string ErrorString)
                {
                }

                public void NewExternalSourceStatus(DGPSSourceType Source, ExternalSourceStatusCode SourceStatusCode)
                {
                }

                /// <summary>
                /// Forwards the status text to the delegate that ConfigurePlugIn assigned.
                /// </summary>
                public void NewGPSStatus(GPSStatusCode StatusCode, string StatusString)
                {
                    // action the status message
                    updateGpsStat(StatusString);
                }

                public void NewHDOP(double HDOP)
                {
                }

                public void NewPDOP(double PDOP)
                {
                }


                /// <summary>
                /// Accepts positions only while the receiver is tracking. As in the ENG loop, a
                /// position with the same GPS time as the previous one is dropped. Otherwise the
                /// signal level comes from the receiver's HDOP using the same bands; for example,
                /// HDOP 8 gives 2.
                /// </summary>
                public void NewPosition(GPSPosition Position)
                {
                    if (gpsReceiver.IsTracking())
                    {
                        m_currentPositionPFToolKit = Position;

                        if (m_currentPositionPFToolKit != null)
                        {
                            DateTime gpsTime = m_currentPositionPFToolKit.GPSTime;

                            if (gpsTime == this.PrevGPSTime)
                            {
                                m_currentPositionPFToolKit = null;
                            }
                            else
                            {
                                this.PrevGPSTime = gpsTime;
                            }

                        }

                        if (m_currentPositionPFToolKit != null)
                        {
                            double HDOP = 0.0;
                            gpsReceiver.GetHDOP(out HDOP);
                            if (HDOP <= 0.0) { m_gpsSignal = 0; }
                            else if (HDOP < 4) { m_gpsSignal = 4; }
                            else if (HDOP < 7) { m_gpsSignal = 3; }
                            else if (HDOP < 9) { m_gpsSignal = 2; }
                            else if (HDOP < 21) { m_gpsSignal = 1; }
                            else { m_gpsSignal = 0; }
                        }
                        else
                        {
                            m_gpsSignal = 0;
                        }
                    }
                    else
                    {
                        // When the receiver is not tracking, the snapshot is cleared and the
                        // signal is set to -1.
                        m_currentPositionPFToolKit = null;
                        m_gpsSignal = -1;
                    }

                }
                #endregion
            }
            /// <summary>
            /// Event sink for the SSF writer. Every event is ignored, but the sink must exist for
            /// ConnectToEvents to advise the writer.
            /// </summary>
            public class SSFWriterEvents : ISSFWriterEvents
            {
                #region ISSFWriterEvents Members
                public void NewCarrierStatus(CarrierStatusCode StatusCode, int CarrierLockTime, string StatusString)
                {
                }

                public void NewError(SSFWriterErrorCode ErrorCode, string ErrorString)
                {
                }

                public void NewPositionLogged()
                {
                }

                public void NewPredictedPostprocessedAccuracy(double PPA)
                {
                }
                #endregion
            }

            /// <summary>
            /// Returns the receiver's status code, or NoCommunication when no receiver has been
            /// created. Most readers below require a status of Ok before they return data.
            /// </summary>
            public static GPSStatusCode GetGPSStatusCode()
            {
                if (gpsReceiver != null)
                {
                    GPSStatusCode status;
                    string message;
                    gpsReceiver.GetGPSStatus(out status, out message);
                    return status;
                }
                else
                {
                    return GPSStatusCode.GPSStatusCode_NoCommunication;
                }
            }
            /// <summary>
            /// Maps each SSF writer error code to an English message for ShowError. Codes not
            /// listed give "Unknown error code".
            /// </summary>
            public static string GetSSFWriterErrorMessage(SSFWriterErrorCode ErrorCode)
            {
                string message;
                switch (ErrorCode)
                {
                    case SSFWriterErrorCode.SSFWriterErrorCode_NoError:
                        message = "The SSFWriter action was a success";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_Unknown:
                        message = "The SSFWriter action failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartFeatureBeforeAnSSFFileWasOpened:
                        message = "Attempt to start feature before an SSF file was opened";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartASecondSSFFile:
                        message = "Attempt to start an additional SSF file while another is open";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartSSFFileWithDuplicateFileName:
                        message = "Attempt to start an SSF file with a duplicate filename";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartSSFFileFailed:
                        message = "Attempt to start an SSF file failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToEndSSFFileFailed:
                        message = "Attempt to end an SSF file failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartASecondFeature:
                        message = "Attempt to start an additional feature while another is in progress";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToEndNonExistentFeature:
                        message = "Attempt to end a feature when no feature is in progress";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartFeatureFailed:
                        message = "Attempt to start a feature failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToEndFeatureFailed:
                        message = "Attempt to end a feature failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToCancelFeatureFailed:
                        message = "Attempt to cancel a feature failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToWriteToSSFFileFailed:
                        message = "Attempt to write to an SSF file failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToReadFromSSFFileFailed:
                        message = "Attempt to read from an SSF file failed";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToEndSSFFileWhenFeatureInProgress:
                        message = "Attempt to end an SSF file when a feature is in progress";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_GPSReceiverControlAlreadyDetached:
                        message = "Attempt to detach a GPSReceiver control when not attached";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_GPSReceiverControlAlreadyAttached:
                        message = "Attempt to attach a GPSReceiver control when already attached";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_SSFFileIsMoreThanAWeekOld:
                        message = "Attempt to append to an SSF file that is more than a week (7 days) old";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToUseCarrierLoggingWhenGNSSReceiverHasNoCarrierChannels:
                        message = "Attempt to use Carrier Logging when GNSS receiver is not capable of generating Carrier Phase information";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AntennaTablesCouldNotBeFound:
                        message = "The PFTAntenna.ini file or the PFTReceiverAntenna.ini file could not be found";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AntennaTablesContainInvalidData:
                        message = "The PFTAntenna.ini file or the PFTReceiverAntenna.ini file contain invalid data";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToSetAntennaTypeThatIsNotValid:
                        message = "Attempt to set an antenna type that is not supported, or is not valid for the connected GNSS receiver";
                        break;

                    case SSFWriterErrorCode.SSFWriterErrorCode_AttemptToSetAntennaMeasurementMethodThatIsNotValid:
                        message = "Attempt to set an antenna measurement method that is not supported by the selected antenna";
                        break;

                    default:
                        message = "Unknown error code";
                        break;
                }

                return message;
            }
            /// <summary>
            /// Registers both sinks. Each connection point is found by the GUID of its event
            /// interface, and Advise returns a cookie that is kept for DisconnectFromEvents. The
            /// connection point wrapper is released after each call.
            /// </summary>
            private void ConnectToEvents()
            {
                // Receiver Events
                IConnectionPoint icp;
                IConnectionPointContainer icpc = (IConnectionPointContainer)gpsReceiver;
                Guid guid = GetInterfaceGuid(typeof(IGPSReceiverEvents));

                icpc.FindConnectionPoint(ref guid, out icp);
                icp.Advise(receiverEvents, out gpsReceiverEventsCookie);
                if (Marshal.IsComObject(icp)) Marshal.ReleaseComObject(icp);

                // Writer Events
                icpc = (IConnectionPointContainer)ssfWriter;
                guid = GetInterfaceGuid(typeof(ISSFWriterEvents));

                icpc.FindConnectionPoint(ref guid, out icp);
                icp.Advise(ssfWriterReceiverEvents, out ssfWriterEventsCookie);
                if (Marshal.IsComObject(icp)) Marshal.ReleaseComObject(icp);
            }
            /// <summary>
            /// Mirror of ConnectToEvents using the stored cookies. It needs the same receiver and
            /// writer that ConnectToEvents advised.
            /// </summary>
            private void DisconnectFromEvents()
            {
                // Receiver Events
                IConnectionPoint icp;
                IConnectionPointContainer icpc = (IConnectionPointContainer)gpsReceiver;
                Guid guid = GetInterfaceGuid(typeof(IGPSReceiverEvents));

                icpc.FindConnectionPoint(ref guid, out icp);
                icp.Unadvise(gpsReceiverEventsCookie);
                if (Marshal.IsComObject(icp)) Marshal.ReleaseComObject(icp);

                // Writer Events
                icpc = (IConnectionPointContainer)ssfWriter;
                guid = GetInterfaceGuid(typeof(ISSFWriterEvents));

                icpc.FindConnectionPoint(ref guid, out icp);
                icp.Unadvise(ssfWriterEventsCookie);
                if (Marshal.IsComObject(icp)) Marshal.ReleaseComObject(icp);
            }
            /// <summary>
            /// Reads the GUID from the interface's GuidAttribute, which FindConnectionPoint
            /// requires. An interface without that attribute makes attr null and throws here.
            /// </summary>
            private Guid GetInterfaceGuid(Type interfaceType)
            {
                GuidAttribute attr = (GuidAttribute)Attribute.GetCustomAttribute(interfaceType, typeof(GuidAttribute));

                return new Guid(attr.Value);
            }
            /// <summary>
            /// Modal message boxes: the calling thread blocks until the user closes them.
            /// </summary>
            public static void ShowError(string message)
            {
                MessageBox.Show(message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);
            }

            private void ShowWarning(string message)
            {
                MessageBox.Show(message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);
            }

            #region RuntimeGPSPosition methods
            /// <summary>
            /// A position is valid only with a snapshot, a receiver status of Ok, a solution type
            /// other than invalid, and Fix above 0. Calling Fix here can play the real-time audio
            /// cues.
            /// </summary>
            public override bool IsPositionValid()
            {
                return (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok && m_currentPositionPFToolKit.SolutionType != GPSSolutionType.GPSSolutionType_Invalid && this.Fix() > 0);
            }

            /// <summary>
            /// The coordinate readers return snapshot values only while the receiver status is Ok.
            /// Unlike ENGPosition, this source has no debug override.
            /// </summary>
            public override double Lat()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok)
                {
                    return m_currentPositionPFToolKit.Latitude;
                }
                return 0.0;
            }

            public override double Lon()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok)
                {
                    return m_currentPositionPFToolKit.Longitude;
                }
                return 0.0;
            }

            public override double Elevation()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok)
                {
                    return m_currentPositionPFToolKit.Altitude;
                }
                return 0.0;
            }

            public override string LatDegMinSec()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok)
                {
                    return ToDegMinSec(m_currentPositionPFToolKit.Latitude, true);
                }
                return "not available";
            }

            public override string LonDegMinSec()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok)
                {
                    return ToDegMinSec(m_currentPositionPFToolKit.Longitude, false);
                }
                return "not available";
            }

            /// <summary>
            /// Checks in order for no receiver, not tracking, no snapshot, an invalid solution and
            /// an invalid position. It then names the autonomous, float or code-corrected solution,
            /// and any other solution type falls to unknown. Because IsPositionValid calls Fix,
            /// reading the status can trigger the audio cues.
            /// </summary>
            public override string Status()
            {
                string gpsStr = null;

                if (gpsReceiver == null)
                {
                    gpsStr = "GPS_STATUS.NO_ENGINE";
                }
                else if (gpsReceiver.IsTracking() == false)
                {
                    gpsStr = "GPS_STATUS.NOT_OPEN";
                }
                else if (m_currentPositionPFToolKit == null)
                {
                    gpsStr = "GPS_STATUS.AQUIRING_FIX";
                }
                else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_Invalid)
                {
                    gpsStr = "GPS_STATUS.AQUIRING_FIX";
                }
                else if (!IsPositionValid())
                {
                    gpsStr = "GPS_STATUS.AQUIRING_FIX";
                }
                else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_Autonomous)
                {
                    gpsStr = "GPS_STATUS.AUTONOMOUS";
                }
                else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_RealTimeFloat)
                {
                    gpsStr = "GPS_STATUS.FLOAT";
                }
                else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_CodeCorrected)
                {
                    gpsStr = "GPS_STATUS.CODE_CORRECTED";
                }
                else
                {
                    gpsStr = "GPS_STATUS.UNKNOWN";
                }

                return CultureManager.GetString(gpsStr);
            }

            /// <summary>
            /// Reports the count whenever a snapshot exists, unless the receiver status is
            /// NotDeltaCorrected. This is a looser test than the Ok check the coordinate readers
            /// use.
            /// </summary>
            public override string SatsUsed()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() != GPSStatusCode.GPSStatusCode_NotDeltaCorrected)
                {
                    return m_currentPositionPFToolKit.NumberOfSatellites.ToString();
                }
                return "not available";
            }

            /// <summary>
            /// Counts the satellites in the receiver's constellation list, but only once a position
            /// snapshot exists.
            /// </summary>
            public override int SatsViewed()
            {
                if (m_currentPositionPFToolKit != null)
                {
                    GPSConstellation posGpsConst;

                    gpsReceiver.GetConstellationInformation(out posGpsConst);

                    if (posGpsConst != null)
                    {
                        return posGpsConst.NumberOfSatellitesInList;
                    }
                }

                return 0;
            }
            public override string UTC_String()
            {
                if (m_currentPositionPFToolKit != null && GetGPSStatusCode() == GPSStatusCode.GPSStatusCode_Ok)
                {
                    System.DateTime gpstime = m_currentPositionPFToolKit.GPSTime;
                    return gpstime.ToString("yyyy-MM-dd hh:mm:ss tt");
                }
                return "N/A";
            }

            /// <summary>
            /// Maps the solution type to 0 for invalid, 1 for autonomous, 2 for real-time float and
            /// 3 for code corrected. Falling from 2 or 3 to 0 or 1 plays RealTimeIsLost.wav, and
            /// rising from 0 or 1 to 2 or 3 plays RealTimeIsOK.wav. Any other solution type keeps
            /// the last value and plays nothing. Example: float followed by autonomous returns 2,
            /// then 1, and plays the lost sound once. The state changes on every call, so the cue
            /// fires on the first read after a change, whichever caller makes it.
            /// </summary>
            public override int Fix()
            {
                if (m_currentPositionPFToolKit == null)
                {
                    m_lastSolutionFixType = 0;
                    return 0;
                }
                else
                {
                    if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_Invalid)
                    {
                        if(m_lastSolutionFixType == 2 || m_lastSolutionFixType == 3)
                        {
                            // The sound file path is the application directory, then the audio
                            // folder, then the file name.
                            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(NorlanorCore.Instance.EnvironmentManager.AppPath + "audio" + Path.DirectorySeparatorChar + "RealTimeIsLost.wav");                        
                        }
                        m_lastSolutionFixType = 0;
                    }
                    
                    else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_Autonomous)
                    {
                        if (m_lastSolutionFixType == 2 || m_lastSolutionFixType == 3)
                        {
                            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(NorlanorCore.Instance.EnvironmentManager.AppPath + "audio" + Path.DirectorySeparatorChar + "RealTimeIsLost.wav");
                        }
                        m_lastSolutionFixType = 1;
                    }
                    else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_RealTimeFloat)
                    {
                        if (m_lastSolutionFixType == 0 || m_lastSolutionFixType == 1)
                        {
                            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(NorlanorCore.Instance.EnvironmentManager.AppPath + "audio" + Path.DirectorySeparatorChar + "RealTimeIsOK.wav");
                        }
                        m_lastSolutionFixType = 2;
                    }
                    else if (m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_CodeCorrected)
                    {
                        if (m_lastSolutionFixType == 0 || m_lastSolutionFixType == 1)
                        {
                            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(NorlanorCore.Instance.EnvironmentManager.AppPath + "audio" + Path.DirectorySeparatorChar + "RealTimeIsOK.wav");
                        }
                        m_lastSolutionFixType = 3;
                    }
                    return m_lastSolutionFixType;
                }
            }

            /// <summary>
            /// Here a 3D fix means a code-corrected solution; every other solution type answers
            /// false.
            /// </summary>
            public override bool Has3DFix()
            {
                return m_currentPositionPFToolKit != null && m_currentPositionPFToolKit.SolutionType == GPSSolutionType.GPSSolutionType_CodeCorrected;
            }

            /// <summary>
            /// -1 is preset, so a receiver that reports -1 is shown as N/A.
            /// </summary>
            public override string HDOP()
            {
                double hdop = -1;
                gpsReceiver.GetHDOP(out hdop);
                if (hdop == -1)
                {
                    return "N/A";
                }
                else
                {
                    return hdop.ToString();
                }
            }

            /// <summary>
            /// The toolkit is not asked for VDOP, so this always answers N/A.
            /// </summary>
            public override string VDOP()
            {
                return "N/A";
            }

            /// <summary>
            /// Same pattern as HDOP, reading PDOP from the receiver into the variable named hdop.
            /// </summary>
            public override string PDOP()
            {
                double hdop = -1;
                gpsReceiver.GetPDOP(out hdop);
                if (hdop == -1)
                {
                    return "N/A";
                }
                else
                {
                    return hdop.ToString();
                }
            }
            public override int GPSSignal()
            {
                return m_gpsSignal;
            }
            /// <summary>
            /// Configures the receiver for NTRIP from DefaultGNSSContact, connects, then waits for
            /// streaming. It returns false when no server address is set, the source table cannot
            /// be shown, the connect call fails, a status query throws, or the final status is
            /// NotConnected. A status other than streaming or NotConnected at the end of the wait
            /// still yields true. The wait cursor is disposed on every return path.
            /// </summary>
            public override bool ConnectToExternalCorrectionSource()
            {

                // A failure creating the wait cursor is logged, and the connection proceeds
                // without one.
                AnimatedWaitCursor waitCursor = null;
                try
                {
                    waitCursor = new AnimatedWaitCursor();
                }
                catch (Exception exc)
                {
                    LoggingService.Log('E', "Error populating coord list:" + exc.Message);
                }

                // If reading the BaseType valid values throws, an empty list is used, and
                // SourceBase keeps whatever value it had.
                List<ValidValue> list = null;
                try
                {
                    list = ValidValueManager.GetValidValues("BaseType");
                }
                catch (Exception) { list = new List<ValidValue>(); }

                // SourceBase is set only when the user's BaseType is SingleBase or VRS and that
                // code appears in the valid-value list. Any other base type leaves SourceBase
                // unchanged.
                foreach (ValidValue value in list)
                {
                    if (value.ValueCode.Equals("SingleBase"))
                    {
                        if (value.ValueCode.Equals(UserSettingsService.Settings.DefaultGNSSContact.BaseType))
                        {
                            gpsReceiver.DGPSSettings.ExternalInternetSettings.SourceBase = SourceBaseType.SourceBaseType_SingleBase;
                            break;
                        }
                    }
                    else if (value.ValueCode.Equals("VRS"))
                    {
                        if (value.ValueCode.Equals(UserSettingsService.Settings.DefaultGNSSContact.BaseType))
                        {
                            gpsReceiver.DGPSSettings.ExternalInternetSettings.SourceBase = SourceBaseType.SourceBaseType_VRS;
                            break;
                        }
                    }
                }

                ExternalSourceStatusCode status = ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected;
                DGPSSourceType srcType;
                string statusString;
                DGPSStatusCode dgpsStatus; // Not used but needed
                int attempts;

                // All receiver setup runs inside this try, and any exception shows its message and
                // returns false. The RTCM age limit is set to 15. A port of 0 leaves the
                // receiver's port unchanged, and an empty user name or password is not sent.
                try
                {
                    // Set to external sourcetype
                    gpsReceiver.DGPSSettings.ExternalInternetSettings.ServerType = InternetServerType.InternetServerType_NTRIP;

                    // Set rtcm age limit
                    gpsReceiver.DGPSSettings.RTCMAgeLimit = 15;

                    // Set settings for url and port for external connection
                    if (UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort != 0)
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.PortID = UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort;

                    if (string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress))
                    {
                        if (waitCursor != null)
                            waitCursor.Dispose();
                        return false;
                    }
                    gpsReceiver.DGPSSettings.ExternalInternetSettings.URL = UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress;

                    // Set User id
                    if (!string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripUsername))
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.UserID = UserSettingsService.Settings.DefaultGNSSContact.NtripUsername;

                    // Set password
                    if (!string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripServerPassword))
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.Password = UserSettingsService.Settings.DefaultGNSSContact.NtripServerPassword;

                    // Set the ntrip server name 
                    if (string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripMountPoint))
                    {
                        // With no stored mount point, the name is reset and ShowNTRIPServerList
                        // fetches the source table for a choice. The chosen name is saved to the
                        // settings, so later connects skip the list.
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.NTRIPServerName = "Not selected";
                        string serverList;
                        if (!gpsReceiver.DGPSSettings.ExternalInternetSettings.ShowNTRIPServerList(out serverList))
                        {
                            if (waitCursor != null)
                                waitCursor.Dispose();
                            ShowError("Failed to retrieve source table list. Please check your server information and data connection");
                            return false;
                        }
                        UserSettingsService.Settings.DefaultGNSSContact.NtripMountPoint = gpsReceiver.DGPSSettings.ExternalInternetSettings.NTRIPServerName;
                    }
                    else
                    {
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.NTRIPServerName = UserSettingsService.Settings.DefaultGNSSContact.NtripMountPoint;
                    }

                    // Connect the receiver to the external source
                    if (!gpsReceiver.ConnectExternalSource())
                    {
                        if (waitCursor != null)
                            waitCursor.Dispose();
                        // On a failed connect, the DGPS status text is shown to the user; the
                        // status code is read only because the call requires it.
                        gpsReceiver.GetDGPSStatus(out dgpsStatus, out statusString);
                        MessageBox.Show(statusString);
                        return false;
                    }

                    // Wait so this starts streaming
                    attempts = 0;

                    // status starts as NotConnected, so the loop runs at least once. It queries up
                    // to 30 times, one second apart, for at most about 29 seconds of waiting, and
                    // leaves early once the source is streaming.
                    while (status != ExternalSourceStatusCode.ExternalSourceStatusCode_Streaming)
                    {
                        attempts++;
                        // Get the source
                        try
                        {
                            gpsReceiver.DGPSStatusDetails.GetExternalSourceStatus(out srcType, out status);
                        }
                        catch (Exception)
                        {
                            if (waitCursor != null)
                                waitCursor.Dispose();
                            return false;
                        }
                        if (status == ExternalSourceStatusCode.ExternalSourceStatusCode_Streaming || attempts >= 30)
                            break;

                        Thread.Sleep(1000);
                    }
                }
                catch (Exception ex)
                {
                    if (waitCursor != null)
                        waitCursor.Dispose();
                    ShowError(ex.Message);
                    return false;
                }

                if (waitCursor != null)
                    waitCursor.Dispose();

                // Only NotConnected counts as failure here; any other non-streaming state after
                // the wait returns true.
                if (status == ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected)
                    return false;

                return true;
            }

            /// <summary>
            /// Disconnects, then polls up to 30 times, one second apart, until the status is
            /// NotConnected. A failed disconnect or a throwing status query returns false, while
            /// reaching 30 attempts still returns true.
            /// </summary>
            public override bool DisconnectExternalCorrectionSource()
            {
                // Disconnect
                bool result = gpsReceiver.DisconnectExternalSource();

                if (!result)
                    return false;

                DGPSSourceType srcType;
                ExternalSourceStatusCode status = ExternalSourceStatusCode.ExternalSourceStatusCode_Streaming;
                int attempts = 0;
                while (status != ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected)
                {
                    attempts++;
                    try
                    {
                        gpsReceiver.DGPSStatusDetails.GetExternalSourceStatus(out srcType, out status);
                    }
                    catch (Exception)
                    {
                        return false;
                    }
                    if (status == ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected || attempts >= 30)
                        break;

                    Thread.Sleep(1000);
                }

                return true;
            }

            /// <summary>
            /// Applies the same base type, server, port and credential settings as
            /// ConnectToExternalCorrectionSource. It then always shows the source table list and
            /// stores the chosen mount point, without connecting. Exceptions are shown to the user
            /// and answer false.
            /// </summary>
            public override bool LookupSourcetable()
            {
                try
                {
                    List<ValidValue> list = null;
                    try
                    {
                        list = ValidValueManager.GetValidValues("BaseType");
                    }
                    catch (Exception) { }

                    foreach (ValidValue value in list)
                    {
                        if (value.ValueCode.Equals("SingleBase"))
                        {
                            if (value.ValueCode.Equals(UserSettingsService.Settings.DefaultGNSSContact.BaseType))
                            {
                                gpsReceiver.DGPSSettings.ExternalInternetSettings.SourceBase = SourceBaseType.SourceBaseType_SingleBase;
                                break;
                            }
                        }
                        else if (value.ValueCode.Equals("VRS"))
                        {
                            if (value.ValueCode.Equals(UserSettingsService.Settings.DefaultGNSSContact.BaseType))
                            {
                                gpsReceiver.DGPSSettings.ExternalInternetSettings.SourceBase = SourceBaseType.SourceBaseType_VRS;
                                break;
                            }
                        }
                    }

                    // Set to external sourcetype
                    gpsReceiver.DGPSSettings.ExternalInternetSettings.ServerType = InternetServerType.InternetServerType_NTRIP;

                    // Set settings for url and port for external connection
                    if (UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort != 0)
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.PortID = UserSettingsService.Settings.DefaultGNSSContact.NtripServerPort;

                    if (string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress))
                        return false;
                    gpsReceiver.DGPSSettings.ExternalInternetSettings.URL = UserSettingsService.Settings.DefaultGNSSContact.NtripServerAddress;

                    // Set User id
                    if (!string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripUsername))
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.UserID = UserSettingsService.Settings.DefaultGNSSContact.NtripUsername;

                    // Set password
                    if (!string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.NtripServerPassword))
                        gpsReceiver.DGPSSettings.ExternalInternetSettings.Password = UserSettingsService.Settings.DefaultGNSSContact.NtripServerPassword;

                    // Set first to get the list
                    string serverList;
                    if (!gpsReceiver.DGPSSettings.ExternalInternetSettings.ShowNTRIPServerList(out serverList))
                        return false;

                    UserSettingsService.Settings.DefaultGNSSContact.NtripMountPoint = gpsReceiver.DGPSSettings.ExternalInternetSettings.NTRIPServerName;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                    return false;
                }


                return true;
            }

            /// <summary>
            /// True only while the receiver reports its external source as streaming. A query that
            /// throws counts as not streaming.
            /// </summary>
            public override bool StreamingCorrections()
            {
                DGPSSourceType srcType;
                ExternalSourceStatusCode status = ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected;

                // Get the source
                try
                {
                    gpsReceiver.DGPSStatusDetails.GetExternalSourceStatus(out srcType, out status);
                }
                catch (Exception)
                {
                    return false;
                }
                return (status == ExternalSourceStatusCode.ExternalSourceStatusCode_Streaming);
            }

            /// <summary>
            /// Normalizes the file name in the settings before opening it. An empty name becomes a
            /// local timestamp in the form yyyy_MM_dd_HH_mm.ssf. A name whose last four characters
            /// do not contain .ssf gets the extension appended, so site1 becomes site1.ssf. The
            /// file goes into the directory part of SSFFileLocationPath.
            /// </summary>
            public override bool StartPostProcessing()
            {
                if (string.IsNullOrEmpty(UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation))
                {
                    UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation = (DateTime.Now.ToString("yyyy_MM_dd_HH_mm") + ".ssf");
                }
                else if(UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation.Length < 4 || !UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation.Substring(UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation.Length-4, 4).Contains(".ssf"))
                {
                    UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation = UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation + ".ssf";
                }

                String fileLocation = UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocationPath;
                string fileDirectory = Path.GetDirectoryName(fileLocation);
                string fileName = UserSettingsService.Settings.DefaultGNSSContact.SSFFileLocation;
                // CreateDirectory does nothing when the directory already exists, so this step is
                // safe to repeat before each start.
                Directory.CreateDirectory(fileDirectory);
                SSFWriterErrorCode error = ssfWriter.StartSSFFile(fileDirectory, fileName);
                if (error == SSFWriterErrorCode.SSFWriterErrorCode_NoError)
                {
                    return true;
                }
                // A duplicate name is treated as an existing file to continue, so the writer
                // appends to it. The writer's error table shows that it refuses to append to files
                // more than a week old. Any other error is shown and answers false.
                if (error == SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartSSFFileWithDuplicateFileName)
                {
                    error = ssfWriter.AppendSSFFile(fileDirectory, fileName);
                    if (error == SSFWriterErrorCode.SSFWriterErrorCode_NoError)
                    {
                        return true;
                    }
                    else
                        ShowError(GetSSFWriterErrorMessage(error));
                }
                else
                    ShowError(GetSSFWriterErrorMessage(error));
                return false;
            }

            /// <summary>
            /// An open feature is ended first, because the writer reports an error when ending a
            /// file while a feature is in progress.
            /// </summary>
            public override bool StopPostProcessing()
            {
                if (ssfWriter.IsFeatureInProgress())
                    ssfWriter.EndFeature("File Closing");

                SSFWriterErrorCode error = ssfWriter.EndSSFFile();
                if (error == SSFWriterErrorCode.SSFWriterErrorCode_NoError)
                {
                    return true;
                }
                else
                {
                    ShowError(GetSSFWriterErrorMessage(error));
                }
                return false;
            }

            public override bool IsSSFFileInProgress()
            {
                return ssfWriter.IsSSFFileInProgress();
            }
            /// <summary>
            /// Returns the toolkit's accuracy estimate, or 0 when there is no valid position. The
            /// IsPositionValid check can also trigger Fix's audio cues.
            /// </summary>
            public override double GPSAccuracy()
            {
                if (m_currentPositionPFToolKit == null || IsPositionValid() == false)
                {
                    return 0;
                }

                return m_currentPositionPFToolKit.EstimatedAccuracy;
            }
            #endregion

            #region Configure and stop
            /// <summary>
            /// Creates the receiver and writer and attaches the writer to the receiver. It builds
            /// the event sinks with the status delegates and advises them before tracking starts,
            /// so the first positions reach NewPosition. If the license cannot be read, it warns
            /// with the receiver's serial number that only simulated GPS is available, and tracking
            /// still starts. The DGPS source stays none until corrections are connected.
            /// </summary>
            public override void ConfigurePlugIn()
            {
                gpsReceiver = new GPSReceiver();
                ssfWriter = new SSFWriter();

                ssfWriter.AttachToGPSReceiverObject(gpsReceiver);

                coordinateTransformer = new CoordinateTransformer();
                latLongConverter = new AngleUnitsConverter();
                lengthConverter = new LengthUnitsConverter();
                speedConverter = new SpeedUnitsConverter();

                receiverEvents = new ReceiverEvents();
                receiverEvents.updateAccuracyDel = updateAccuracy;
                receiverEvents.updateGpsStat = updateGPSStatus;

                ssfWriterReceiverEvents = new SSFWriterEvents();

                ConnectToEvents();


                string test = "YOUR-TOOLKIT-LICENSE-KEY";

                string activation = AuthorizationHelper.GenerateAuthorizationString(test);
                if (!gpsReceiver.ReadLicenseFromString(activation, string.Empty))
                {
                    LicenseStatusCode licenseStatus;
                    string serialNumber;
                    string expiryDate;
                    string licenseName;
                    int required;
                    gpsReceiver.GetLicenseStatus(out licenseStatus, out serialNumber, out expiryDate, out licenseName, out required);

                    ShowWarning(String.Format("Authorization failed: {0}. Only simulated GPS will be available.", serialNumber));
                }

                gpsReceiver.StartTracking();
                gpsReceiver.DGPSSettings.Source = DGPSSourceType.DGPSSourceType_None;
            }

            /// <summary>
            /// Unadvises the event sinks, then disconnects any correction stream. The disconnect
            /// can poll for up to about 29 seconds.
            /// </summary>
            public override void StopPlugin()
            {
                DisconnectFromEvents();
                DisconnectExternalCorrectionSource();
            }
            #endregion
        }
    }
        #endregion
}
