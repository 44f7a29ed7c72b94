/*
 * Runs the monitoring side of a FID sensor. It wraps the FIDEngine plug-in and turns its readings
 * into background averages, response times and timed integrated measurements, playing warning or
 * alarm audio as readings are read. Each kind of capture is started by a public Start method that
 * sets m_readingState and m_pollingInterval and launches one polling thread. That thread loops
 * while m_continuePolling holds, and the matching Stop method clears the flag and waits briefly on
 * m_evtPollingExited. Integrated scans also run an auto-save thread, a separate thread records GPS
 * breadcrumbs while tracking is on, and the scan, site, operator name and background offset are
 * static, so every instance shares them.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Threading;
using Norlanor;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Hosted as a Norlanor plug-in: StartPlugIn binds the engine that every reading member uses,
    /// and StopPlugIn ends auto-save and position tracking.
    /// </summary>
    public class FIDService : INorlanorPlugIn, IDisposable
    {
        /// <summary>
        /// Picks, for each integrated measurement, the engine's capture average (true) or capture
        /// maximum (false); StartIntegratedScan overwrites it from user settings before each
        /// polling thread starts.
        /// </summary>
        private bool m_useAveragedIntegratedReadings = true;

        /// <summary>
        /// The internal state machine for background, pc and response time readings
        /// </summary>
        enum ReadingStateEnum
        {
            None,
            Integrated,
            Instantaneous,
            CalibrationPrecision,
            ResponseTime,
            Background
        }
        /// <summary>
        /// Drives both polling loops: Start methods set it before their thread starts, Stop and
        /// Clear methods and each polling thread's exit put it back to None, and ReadyForCapture
        /// needs it at None.
        /// </summary>
        private ReadingStateEnum m_readingState;

        /// <summary>
        /// A reference to the FID engine
        /// </summary>
        private FIDEngine m_eng;

        /// <summary>
        /// Indicates whether or not the background, pc and response time readings are complete
        /// </summary>
        private bool m_captureComplete = false;

        /// <summary>
        /// Fields to manage the polling threads of the background and response time
        /// </summary>
        double m_RunningPPMTotal = 0.0; //For Background Average
        /// <summary>
        /// Count of valid background readings; with m_RunningPPMTotal it gives the running mean,
        /// e.g. a total of 12.0 over 3 readings makes 4.0.
        /// </summary>
        int m_RunningPPMCount = 0;	//For Background Average
        double m_backgroundAverage = 0.0;
        /// <summary>
        /// Highest background PPM seen; it starts at 0.0, so readings at or below zero never raise
        /// it.
        /// </summary>
        double m_backgroundHigh = 0.0;
        /// <summary>
        /// Written by the response-time polling thread and, while that capture runs, by the
        /// ResponseTimeSeconds getter.
        /// </summary>
        Int32 m_responseTimeSeconds = 0;
        /// <summary>
        /// Created signaled so a Stop call before any polling thread has run returns at once; each
        /// polling thread resets it on entry and sets it on exit.
        /// </summary>
        private ManualResetEvent m_evtPollingExited = new ManualResetEvent(true);
        private Thread m_pollingThread = null;
        /// <summary>
        /// Loop condition shared by every polling thread; the threads also clear it themselves when
        /// a capture finishes or a reading fails, and InCapture reports it.
        /// </summary>
        private bool m_continuePolling = false;
        /// <summary>
        /// Milliseconds per polling cycle; the threads sleep it in ten slices, and the Stop methods
        /// wait a tenth of it plus 100 ms.
        /// </summary>
        private int m_pollingInterval;

		/// <summary>
        /// Fields to wrap the position tracking thread
        /// </summary>
        private Thread m_positionTrackingThread = null;
        /// <summary>
        /// Signaled whenever no tracking thread runs; PositionTracking resets it on entry and sets
        /// it on exit, and the setter waits on it.
        /// </summary>
        private ManualResetEvent m_evtPositionTrackingExited = new ManualResetEvent(true);
        /// <summary>
        /// Milliseconds between position checks, slept in ten slices of a tenth each so that a stop
        /// is noticed within one slice, e.g. 200 ms at the default 2000.
        /// </summary>
        int m_trackingInterval = 2000;
        /// <summary>
        /// A new breadcrumb is only recorded when the fix lies farther than this from the last
        /// recorded one.
        /// </summary>
        const double m_compareDistance = 5; //expressed in meters

        /// <summary>
        /// Fields to wrap the response time thread
        /// </summary>
        DateTime m_ResponseTimeStartTime = new DateTime();
        /// <summary>
        /// StartResponseTime stores the caller's target; the response-time capture completes on the
        /// first valid reading at or above it.
        /// </summary>
        double m_TargetPPM = 0.0; //The target PPM for the response time scan

        /// <summary>
        /// Used to persist the current scan between restarts
        /// </summary>
        private static IntegratedScan m_CurrentScan;
        
        /// <summary>
        /// Static, so every instance and caller share one operator name; AlarmAudio and
        /// DetermineAudio test it for a volume override.
        /// </summary>
        static string s_operatorNameFirst = "Unknown";
        static string s_operatorNameLast = "User";
        /// <summary>
        /// Static, so all instances see the same site object through LoadedSite.
        /// </summary>
        static Site m_currentSite = new Site();
		public static Job InMemoryLoadedJob = new Job();
        /// <summary>
        /// StopIntegratedScan sets this back to false.
        /// </summary>
        public static bool IntegratedScanInitiated = false;
 
        /// <summary>
        /// Starts at year 1, so the first elapsed-time check is huge and the first sound plays at
        /// once; DetermineAudio moves it only when a file is actually played.
        /// </summary>
        DateTime m_lastAudioPlayTime = new DateTime(1, 1, 1);
        /// <summary>
        /// Same idea for the alarm sound, which is throttled separately at six seconds.
        /// </summary>
        DateTime m_lastAlarmPlayTime = new DateTime(1, 1, 1);
        /// <summary>
        /// Folder prefix built in the constructor; every sound path is this prefix followed by a
        /// bare file name.
        /// </summary>
        string m_audioDirectory;

        /// <summary>
        /// Latch for the exceedance sound: set when that sound plays, and cleared in DetermineAudio
        /// whenever the exceedance branch is not taken, so it plays once per excursion above the
        /// level unless forced.
        /// </summary>
        public bool playedExceedanceAlarm;

        /// <summary>
        /// Set by StartBackgroundReading to now plus the configured sample seconds;
        /// BackgroundSecondsRemaining counts down to it.
        /// </summary>
        private DateTime m_backgroundEndTime;

        /// <summary>
        /// Fields to wrap the auto-save thread
        /// </summary>
        private Thread m_autoSaveThread;
        /// <summary>
        /// Sleep slice in milliseconds for the auto-save worker; it is 0 until the first
        /// StartAutoSaveThread call sets it to 500.
        /// </summary>
        private int m_autosaveRefreshInterval;
        /// <summary>
        /// Loop flag for the auto-save worker, also used by StartAutoSaveThread and
        /// StopAutoSaveThread to tell whether a worker is running.
        /// </summary>
        private bool m_continueAutoSave;
        private ManualResetEvent m_evtAutoSaveThreadExited = new ManualResetEvent(true);

        public FIDService()
        {
            // Built once from the application path; DetermineAudio and AlarmAudio append a file
            // name to it.
            m_audioDirectory = NorlanorCore.Instance.EnvironmentManager.AppPath + "audio" + Path.DirectorySeparatorChar;
        }

        #region properties
        
        /// <summary>
        /// Operator's first name
        /// </summary>
        public static string OperatorNameFirst
        {
            get { return s_operatorNameFirst; }
            set { s_operatorNameFirst = value; }
        }

        /// <summary>
        /// Operator's last name
        /// </summary>
        public static string OperatorNameLast
        {
            get { return s_operatorNameLast; }
            set { s_operatorNameLast = value; }
        }

        /// <summary>
        /// Operator name as first last
        /// </summary>
        public static string OperatorNameFull
        {
            // Joined with one space, e.g. the defaults give "Unknown User".
            get { return string.Format("{0} {1}", s_operatorNameFirst, s_operatorNameLast); }
        }

        /// <summary>
        /// Master switch for DetermineAudio; while it is false no warning or exceedance sound
        /// plays, though AlarmAudio does not look at it.
        /// </summary>
        bool m_enableExceedanceAudio = false;
        public bool EnableExceedanceAudio
        {
            get { return m_enableExceedanceAudio;  }
            set { m_enableExceedanceAudio = value; }
        }

        /// <summary>
        /// The currently loaded site object in memory. Sites are always associated with jobs.
        /// </summary>
        public static Site LoadedSite
        {
            get { return m_currentSite; }
            set { m_currentSite = value; }
        }
        /// <summary>
        /// The currently loaded health scan object.
        /// </summary>
        public static IntegratedScan CurrentScan
        {
            get { return m_CurrentScan; }
            set
            {
                m_CurrentScan = value;
            }
        }

        public static bool CurrentScanIsInitOrPC
        {
            get
            {
                // Exact, case-sensitive match on "Init" or "PC", unlike the lower-cased switches
                // in the properties below.
                return (CurrentScan.SiteEventHeader.Event == "Init" || CurrentScan.SiteEventHeader.Event == "PC");
            }
        }

        /// <summary>
        /// Determines if an integrated scan is running
        /// </summary>
        public bool RunningIntegratedScan
        {
            get
            {
                // Goes through CurrentReading rather than the engine directly, so checking this
                // property can also trigger warning or alarm audio; it is true only when the scan
                // is flagged running and the reading status is 2.
                return (m_CurrentScan.IsRunning && CurrentReading.Status == 2);
            }
        }

        /// <summary>
        /// Indicates whether or not the user has stopped their own scan
        /// </summary>
        public bool UserPausedIntegratedScan
        {
            get
            {
                // A scan flagged as not running while the reading status is 2 or 3 counts as
                // paused by the user; any other status gives false.
                if (!m_CurrentScan.IsRunning)
                {
                    if (CurrentReading.Status == 2 || CurrentReading.Status == 3)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Determines if we are in the background, pc or response time 
        /// </summary>
        public bool InCapture
        {
            // True from a Start call until the polling thread or a Stop call clears the flag,
            // including when a thread ends itself on completion or on a bad reading.
            get { return m_continuePolling; }
        }

        /// <summary>
        /// Determines if the background, pc or response time scan is complete
        /// </summary>
        public bool CaptureComplete
        {
            // Stays true after a capture finishes until ClearBackgroundReading or
            // ClearResponseTime runs, which the Start and Stop methods for those captures call.
            get { return m_captureComplete; }
        }

        /// <summary>
        /// Determines if the engine is ready for a scan to be run
        /// </summary>
        public bool ReadyForCapture
        {
            get
            {
                // Needs engine status 2, no active capture state and no completed capture still
                // waiting to be cleared; e.g. a finished background reading blocks a new one until
                // ClearBackgroundReading runs.
                if (m_eng.LastReading.Status == 2 &&
                    m_readingState == ReadingStateEnum.None &&
                    !m_captureComplete)
                        return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// Returns the last FID Engine reading
        /// </summary>
        public SensorReading CurrentReading
        {
            get 
            {
                SensorReading retVal = null;
                // The engine's reading is returned unchanged; the audio calls are side effects of
                // reading this property, which the polling threads do on their checks.
                retVal = m_eng.LastReading;

                // Valid readings are checked against the warning thresholds, invalid ones with
                // status 0 or 1 sound the alarm, and other invalid statuses stay silent.
                if (retVal.IsValid)
                {
                    DetermineAudio(retVal.PPM, false);
                }
                else if (retVal.Status == 0 || retVal.Status == 1)
                {
                    AlarmAudio(retVal);
                }

                return retVal;
            }
        }

        /// <summary>
        /// Returns the last PreFlameOut FID Engine reading
        /// </summary>
        public SensorReading PreFlameOutReading
        {
            get
            {
                return m_eng.PreFlameOutReading;
            }
        }

        /// <summary>
        /// Calling GetInstantAverageReading returns a reading that is the average of 
        /// all PPMs collected between the calling of GetInstantAverageReading. 
        /// Should be called only once in a polling interval. If called 10 times in a 
        /// second, then the Measurement returned would contain the average of all of the 
        /// instant PPM readings (1/s) collected during that second, and no others - until 
        /// GetInstantAverageReading is called again (a new time interval is begun).
        /// </summary>
        public SensorReading InstantAverageReading
        {
            get
            {
                return m_eng.InstantAverageReading;
            }
        }

        private void AlarmAudio(SensorReading r)
        {
            // One alarm at most every six seconds; a call inside that window does nothing, not
            // even the volume change.
            TimeSpan tsLastPlay = DateTime.Now.Subtract(m_lastAlarmPlayTime);
            if (tsLastPlay.TotalSeconds >= 6)
            {
                // Go to full volume now
                if (FIDService.OperatorNameFirst.Equals("NO", StringComparison.OrdinalIgnoreCase) && FIDService.OperatorNameLast.Equals("VOL", StringComparison.OrdinalIgnoreCase))
                {
                    // The operator name NO VOL, in any case, mutes the device; otherwise the
                    // volume is only raised to 100 when it is lower.
                    NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = 0;
                }
                else if (NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct < 100)
                {
                    NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = 100;
                }

                string wavFile = null;

                wavFile = "dingdong.wav";

                // The alarm time is recorded only after a file has been handed to the device.
                if (!string.IsNullOrEmpty(wavFile))
                {
                    NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(m_audioDirectory + wavFile);
                    m_lastAlarmPlayTime = DateTime.Now;
                }
            }
        }

        /// <summary>
        /// Determines which audio to playback based on passed-in PPM and actual PPM exceedances
        /// and plays it through audio device. playExceedanceAudioRegardless forces the value
        /// of playedExceedanceAlarm to be ignored.
        /// </summary>
        public void DetermineAudio(double ppm, bool playExceedanceAudioRegardless)
        {
            // With audio disabled the call returns before anything else, so the latch and the play
            // time stay untouched.
            if (!m_enableExceedanceAudio)
            {
                return;
            }

            UserSettings s = UserSettingsService.Settings;
            string wavFile = null;

            // A two-second throttle is shared by all three levels, and the user's PlayAudio
            // setting must also be on.
            TimeSpan ts = DateTime.Now.Subtract(m_lastAudioPlayTime);
            if (s.PlayAudio && ts.TotalSeconds >= 2)
            {
                // Go to full volume now
                if (FIDService.OperatorNameFirst.Equals("NO", StringComparison.OrdinalIgnoreCase) && FIDService.OperatorNameLast.Equals("VOL", StringComparison.OrdinalIgnoreCase))
                {
                    NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = 0;
                }
                else if (NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct < 100)
                {
                    NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = 100;
                }

                // Levels are tested highest first, and each test also needs its own setting, so a
                // reading above the exceedance level with exceedance audio off falls through to
                // the warning 2 or 1 sound. With no scan loaded and a zero offset the levels are
                // 500, 400 and 200, so e.g. 450 PPM picks AudioFileWarn2.
                if (ppm >= FIDService.InstantExceedancePPM && s.PlayAudioExceedance)
                {
                    // With the latch set and no force, wavFile stays null, so nothing plays and
                    // the latch stays set.
                    if (!playedExceedanceAlarm || playExceedanceAudioRegardless)
                    {
                        wavFile = s.AudioFileExceedance;
                        playedExceedanceAlarm = true;
                    }
                }
                else if (ppm >= InstantWarn2PPM && s.PlayAudioWarn2)
                {
                    wavFile = s.AudioFileWarn2;
                    playedExceedanceAlarm = false;
                }
                else if (ppm >= InstantWarn1PPM && s.PlayAudioWarn1)
                {
                    wavFile = s.AudioFileWarn1;
                    playedExceedanceAlarm = false;
                }
                else
                {
                    // Below every level, or with those sounds disabled, the latch resets, so the
                    // next crossing plays the exceedance sound again.
                    playedExceedanceAlarm = false;
                }

                // The throttle clock moves only when a sound was played, so a silent call does not
                // delay the next one.
                if (!string.IsNullOrEmpty(wavFile))
                {
                    NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(m_audioDirectory + wavFile);
                    m_lastAudioPlayTime = DateTime.Now;
                }
            }
        }

        public double BackgroundReadingAvg
        {
            get { return m_backgroundAverage; }
        }

        public double BackgroundReadingHigh
        {
            get { return m_backgroundHigh; }
        }

        public int ResponseTimeSeconds
        {
            get
            {
                // While a response-time capture runs, the value is computed live from the start
                // time and truncated to whole seconds. Afterwards the thread has put the state
                // back to None, and the last stored value is returned, e.g. a capture that
                // completes 7.8 s after start reports 7.
                if (m_readingState == ReadingStateEnum.ResponseTime)
                {
                    TimeSpan elapsedTimeResponse = DateTime.Now.Subtract(m_ResponseTimeStartTime);
                    m_responseTimeSeconds = (Int32)elapsedTimeResponse.TotalSeconds;
                    // A start time later than now would give a negative count, so it is clamped to
                    // zero.
                    if (m_responseTimeSeconds < 0) m_responseTimeSeconds = 0;
                }

                return m_responseTimeSeconds;
            }
        }

        /// <summary>
        /// Added to every instantaneous and integrated threshold below and stored on each
        /// integrated measurement; it is static, so one offset serves all instances.
        /// </summary>
        private static double m_backgroundOffsetPPM = 0.0;
        public static double BackgroundOffsetPPM
        {
            get
            {
                return m_backgroundOffsetPPM;
            }
            set
            {
                m_backgroundOffsetPPM = value;
            }
        }

        public static bool PreviousSiteGridWasInExceedance
        {
            get
            {
                // Compares the previous stage's initial integrated PPM with the site's integrated
                // exceedance level, with no background offset added. 1-10d looks at the initial
                // event, 2-10d at the first ten-day, month at the second ten-day and month10d at
                // the thirty-day. Init, PC, any other event or a missing scan give false; event
                // names are matched lower-cased.
                if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader != null)
                {
                    switch (m_CurrentScan.SiteEventHeader.Event.ToLower())
                    {
                        case "init":
                        case "pc":
                            return false;
                        case "1-10d":
                            // e.g. an initial integrated reading of 30 PPM against a level of 25
                            // returns true, and equality also counts.
                            if (m_CurrentScan.SiteEventHeader.InitialIntegratedPPM >= m_CurrentScan.SiteEventHeader.Site.Integrated_ExceedanceLevel_PPM)
                            {
                                return true;
                            }
                            break;
                        case "2-10d":
                            if (m_CurrentScan.SiteEventHeader.TenDay1_initialIntegratedPPM >= m_CurrentScan.SiteEventHeader.Site.Integrated_ExceedanceLevel_PPM)
                            {
                                return true;
                            }
                            break;
                        case "month":
                            if (m_CurrentScan.SiteEventHeader.TenDay2_initialIntegratedPPM >= m_CurrentScan.SiteEventHeader.Site.Integrated_ExceedanceLevel_PPM)
                            {
                                return true;
                            }
                            break;
                        case "month10d":
                            if (m_CurrentScan.SiteEventHeader.ThirtyDay_initialIntegratedPPM >= m_CurrentScan.SiteEventHeader.Site.Integrated_ExceedanceLevel_PPM)
                            {
                                return true;
                            }
                            break;
                    }
                }

                return false;
            }
        }

        /*
         * Only final exceedance points are returned from this property.
         */
        public static List<ExceedancePoint> ActualExceedancePoints
        {
            get
            {
                // Starts empty, so a missing scan, header or point list yields an empty list
                // rather than null.
                List<ExceedancePoint> allExceedances = new List<ExceedancePoint>();

                if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader != null)
                {
                    if (m_CurrentScan.SiteEventHeader.ExceedancePoints != null && m_CurrentScan.SiteEventHeader.ExceedancePoints.Count > 0)
                    {
                        foreach (ExceedancePoint ep in m_CurrentScan.SiteEventHeader.ExceedancePoints)
                        {
                            // The event decides which stage's exceedance flag keeps a point in the
                            // result.
                            switch (m_CurrentScan.SiteEventHeader.Event.ToLower())
                            {
                                case "init":
                                    // For init the header's own list object is returned, not a
                                    // copy, so changes the caller makes to it reach the scan.
                                    allExceedances = m_CurrentScan.SiteEventHeader.ExceedancePoints;
                                    break;
                                case "1-10d":
                                    if (ep.Initial.IsExceedance)
                                    {
                                        allExceedances.Add(ep);
                                    }
                                    break;
                                case "2-10d":
                                    if (ep.TenDay1.IsExceedance)
                                    {
                                        allExceedances.Add(ep);
                                    }
                                    break;
                                case "month":
                                    // A month event keeps points that exceeded in one stage and
                                    // cleared in the next: e.g. Initial true with TenDay1 false is
                                    // kept, while Initial, TenDay1 and TenDay2 all true is not.
                                    if ((ep.Initial.IsExceedance && !ep.TenDay1.IsExceedance) ||
                                        (ep.TenDay1.IsExceedance && !ep.TenDay2.IsExceedance))
                                    {
                                        allExceedances.Add(ep);
                                    }
                                    break;
                                case "month10d":
                                    if (ep.ThirtyDay.IsExceedance)
                                    {
                                        allExceedances.Add(ep);
                                    }
                                    break;
                                case "pc":
                                    // As with init, the stored list itself is returned.
                                    allExceedances = m_CurrentScan.SiteEventHeader.ExceedancePoints;
                                    break;
                            }
                        }
                    }
                }

                return allExceedances;
            }
        }

        public static double InstantExceedancePPM
        {
            get
            {
                // The site level plus the background offset, with a fallback of 500 when no site
                // is loaded; e.g. a site level of 500 with an offset of 3.5 gives 503.5.
                if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader != null && m_CurrentScan.SiteEventHeader.Site != null)
                {
                    return m_CurrentScan.SiteEventHeader.Site.Instantaneous_ExceedanceLevel_PPM + BackgroundOffsetPPM;
                }
                return 500.0 + BackgroundOffsetPPM;
            }
        }

        public double InstantWarn1PPM
        {
            get
            {
                // Same pattern, with a fallback of 200 before the offset.
                if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader != null && m_CurrentScan.SiteEventHeader.Site != null)
                {
                    return m_CurrentScan.SiteEventHeader.Site.Instantaneous_WarningLevel1_PPM + BackgroundOffsetPPM;
                }
                return 200.0 + BackgroundOffsetPPM;
            }
        }

        public double InstantWarn2PPM
        {
            get
            {
                // Same pattern, with a fallback of 400 before the offset.
                if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader != null && m_CurrentScan.SiteEventHeader.Site != null)
                {
                    return m_CurrentScan.SiteEventHeader.Site.Instantaneous_WarningLevel2_PPM + BackgroundOffsetPPM;
                }
                return 400.0 + BackgroundOffsetPPM;
            }
        }

        public double IntegratedExceedancePPM
        {
            get
            {
                // Uses the integrated level, falling back to 25, plus the offset;
                // PreviousSiteGridWasInExceedance compares against the raw site level instead.
                if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader != null && m_CurrentScan.SiteEventHeader.Site != null)
                {
                    return m_CurrentScan.SiteEventHeader.Site.Integrated_ExceedanceLevel_PPM + BackgroundOffsetPPM;
                }
                return 25.0 + BackgroundOffsetPPM;
            }
        }

        public int PositionTrackingInterval
        {
            get
            {
                return m_trackingInterval;
            }
            set
            {
                // The tracking thread reads this on every sleep slice, so a change takes effect at
                // the next slice; it also sets how long the setter waits for that thread to end.
                m_trackingInterval = value;
            }
        }


        private bool m_trackPositionBreadcrumbs = false;
        public bool TrackPositionBreadcrumbs
        {
            get { return m_trackPositionBreadcrumbs; }
            set
            {
                // Tracking that runs already goes on: only a change to true starts a thread.
                bool start = value && !m_trackPositionBreadcrumbs;
                // The flag is written before the thread starts, because the thread's loop stops as
                // soon as it reads false.
                m_trackPositionBreadcrumbs = value;
                if (start)
                {
                    m_positionTrackingThread = new Thread(new ThreadStart(this.PositionTracking));
                    m_positionTrackingThread.Priority = ThreadPriority.BelowNormal;
                    m_positionTrackingThread.Name = "FIDService Position Tracking Thread";
                    m_positionTrackingThread.Start();
                }
                else if (!value)
                {
                    // Waits up to a tenth of the interval plus 100 ms, e.g. 300 ms at 2000, for
                    // the thread to notice the flag. The last breadcrumb is then marked as a stop
                    // point, which also happens when the flag was already false.
                    m_evtPositionTrackingExited.WaitOne((m_trackingInterval / 10) + 100, false);
                    if (m_CurrentScan != null && m_CurrentScan.SiteEventHeader.PositionBreadcrumbs.Count > 0)
                    {
                        m_CurrentScan.SiteEventHeader.PositionBreadcrumbs[m_CurrentScan.SiteEventHeader.PositionBreadcrumbs.Count - 1].IsStopPoint = true;
                    }
                } 
            }
        }

        void PositionTracking()
        {
            // Reset on entry so a later setter call can wait for this thread's exit signal.
            m_evtPositionTrackingExited.Reset();
            double lat = 0.0;
            double lon = 0.0;
            // The last recorded fix starts at 0,0, so the first distance check is measured from
            // there.
            double lastLat = 0.0;
            double lastLon = 0.0;

            int i = 0;

            while (m_trackPositionBreadcrumbs)
            {
                // Breadcrumbs are only taken while the current scan is flagged running and the
                // position service reports a valid fix; otherwise the thread just sleeps.
                if (m_CurrentScan != null && m_CurrentScan.IsRunning && PositionService.IsPositionValid)
                {
                    lat = PositionService.Lat;
                    lon = PositionService.Lon;

                    // A fix of exactly 0,0 is skipped, and a fix within m_compareDistance of the
                    // last recorded one is dropped, so standing still adds nothing.
                    if (!(lat.Equals(0.0) && lon.Equals(0.0)) && PositionService.CalcDistance(lastLat, lastLon, lat, lon) > m_compareDistance)
                    {
                        // The reference point moves only when a breadcrumb is recorded, so slow
                        // drift adds up until it passes the distance.
                        lastLat = lat;
                        lastLon = lon;

                        PositionBreadcrumb pb = new PositionBreadcrumb();
                        pb.Lat = lat;
                        pb.Lon = lon;

                        pb.HDOP = PositionService.HDOP;
                        pb.VDOP = PositionService.VDOP;
                        pb.PDOP = PositionService.PDOP;   
                        pb.SatellitesUsed = PositionService.SatsUsed;
                        pb.UTC = PositionService.UTC_String;

                        pb.TimeStamp = DateTime.Now;

                        // The breadcrumb's current easting and northing seed the by-ref arguments,
                        // which then receive the projected values.
                        double easting = pb.Easting;
                        double northing = pb.Northing;
                        FastMapService.TransformFromWGS84(pb.Lat, pb.Lon, ref easting, ref northing);
                        pb.Easting = easting;
                        pb.Northing = northing;

                        m_CurrentScan.AddPositionBreadcrumb(pb);
                    }
                }

                // Ten slices of a tenth of the interval each, with the flag checked before every
                // slice.
                for (i = 1; i <= 10; i++)
                {
                    if (m_trackPositionBreadcrumbs)
                    {
                        Thread.Sleep(m_trackingInterval / 10);
                    }
                }
            }

            // Reached once the flag turns false, and it releases the setter's wait.
            m_evtPositionTrackingExited.Set();
        }

        /// <summary>
        /// Gets the remaining number of seconds for the background sampling
        /// </summary>
        public int BackgroundSecondsRemaining
        {
            get
            {
                int rv = 0;
                try
                {
                    // Truncated toward zero, e.g. 4.7 s left gives 4; a past end time, including
                    // the default before any background start, clamps to 0.
                    rv = (int)m_backgroundEndTime.Subtract(DateTime.Now).TotalSeconds;
                    if (rv < 0)
                        rv = 0;
                }
                catch (Exception)
                {
                }
                return rv;
            }
        }
        
        #endregion

        #region public methods
        /// <summary>
        /// Starts a Background sampling or PC Scan
        /// </summary>
        public void StartBackgroundReading()
        {
            // Resets the sums and the completion flag first, so the running average starts fresh.
            ClearBackgroundReading();
            m_readingState = ReadingStateEnum.Background;
            m_pollingInterval = 1000;
            // The configured seconds set the sampling window, but completion is only checked after
            // a valid reading, so the capture can run past the end time while readings are
            // invalid.
            m_backgroundEndTime = DateTime.Now.AddSeconds(UserSettingsService.Settings.Background_SampleRate_Seconds);
            // Blocks the caller for 400 ms before the thread starts.
            Thread.Sleep(400);

            // Start the polling thread
            m_continuePolling = true;
            // The flag is set before the thread starts because EnginePolling exits at once if it
            // is false; all captures share this thread field and exit event.
            m_pollingThread = new Thread(new ThreadStart(this.EnginePolling));
            m_pollingThread.Priority = ThreadPriority.Normal;
            m_pollingThread.Name = "FIDService Polling Thread";
            m_pollingThread.Start();
        }

        /// <summary>
        /// Stops a Background sampling or PC Scan
        /// </summary>
        public void StopBackgroundReading()
        {
            // Signal thread to exit
            m_continuePolling = false;
            // Waits at most 1000 / 10 + 100 = 200 ms for EnginePolling to signal its exit before
            // the fields are cleared.
            m_evtPollingExited.WaitOne((m_pollingInterval / 10) + 100, false);

            // Clear all the data members
            ClearBackgroundReading();
            m_readingState = ReadingStateEnum.None;
        }

		/// <summary>
        /// Clears the internal fields associated with the background reading 
        /// </summary>
        public void ClearBackgroundReading()
        {
            // Also used on its own to clear a finished background capture, which lets
            // ReadyForCapture turn true again.
            m_backgroundAverage = 0.0;
            m_backgroundHigh = 0.0;
            m_RunningPPMCount = 0;
            m_RunningPPMTotal = 0.0;
            m_captureComplete = false;
            m_readingState = ReadingStateEnum.None;
        }

        /// <summary>
        /// Starts a response time capture
        /// </summary>
        public void StartResponseTime(double TargetPPM)
        {
            // Clear the public properties
            ClearResponseTime();

            // The target has to be set before the thread starts, since the first polling pass
            // compares against it.
            m_TargetPPM = TargetPPM;
            m_readingState = ReadingStateEnum.ResponseTime;
            m_pollingInterval = 1000;
            // Elapsed time is measured from this call, not from the thread's first poll.
            m_ResponseTimeStartTime = DateTime.Now;

            // Start the polling thread
            m_continuePolling = true;
            m_pollingThread = new Thread(new ThreadStart(this.EnginePolling));
            m_pollingThread.Priority = ThreadPriority.Normal;
            m_pollingThread.Name = "FIDService Polling Thread";
            m_pollingThread.Start();
        }

        /// <summary>
        /// Stops a response time capture
        /// </summary>
        public void StopResponseTime()
        {
            // Signal thread to exit
            m_continuePolling = false;
            // Waits up to 200 ms at the 1000 ms interval.
            m_evtPollingExited.WaitOne((m_pollingInterval / 10) + 100, false);

            // Reset the state
            ClearResponseTime();
            m_readingState = ReadingStateEnum.None;
        }

        /// <summary>
        /// Clears the internal fields associated with the response time
        /// </summary>
        public void ClearResponseTime()
        {
            // Resets the stored seconds, so ResponseTimeSeconds reads 0 until a new capture runs.
            m_responseTimeSeconds = 0;
            m_captureComplete = false;
            m_readingState = ReadingStateEnum.None;
        }

		/// <summary>
        /// Starts an integrated scan
        /// </summary>
        public void StartIntegratedScan()
        {
            // State and interval are set before the thread starts; e.g. a sample rate of 10 s
            // gives 10000 ms cycles, polled in 1000 ms slices.
            m_readingState = ReadingStateEnum.Integrated;
            m_pollingInterval = (UserSettingsService.Settings.Integrated_SampleRate_Seconds * 1000);
            // The choice between average and maximum is fixed for this run from the settings at
            // start.
            m_useAveragedIntegratedReadings = UserSettingsService.Settings.Integrated_UseAveragedIntegratedReadings;

            // Engine capture is turned on here; the integrated thread turns it off and on again
            // around each measurement.
            m_eng.InCapture = true;

            // Only a scan not already flagged running gets the start comment, so starting a
            // running scan again adds no duplicate; the 12-hour format carries an AM/PM marker.
            if (!m_CurrentScan.IsRunning)
            {
                m_CurrentScan.AddCommentToLastIntegratedMeasurement("Integrated scan started at " + DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss tt") + ".");
            }
            m_CurrentScan.IsRunning = true;

			// Start the polling thread
            m_continuePolling = true;
            m_pollingThread = new Thread(new ThreadStart(this.EnginePolling_Integrated));
            m_pollingThread.Priority = ThreadPriority.Normal;
            m_pollingThread.Name = "FIDService Polling Thread";
            m_pollingThread.Start();

            // Start the auto-save thread
            this.StartAutoSaveThread();
        }

        /// <summary>
        /// Stops an integrated scan
        /// </summary>
        public void StopIntegratedScan()
        {
            // Signal thread to exit
            m_continuePolling = false;
            // Engine capture is turned off at once, before the thread has finished winding down.
            m_eng.InCapture = false;
            // The stop comment is added only when the scan was still flagged running.
            if (m_CurrentScan.IsRunning)
            {
                m_CurrentScan.AddCommentToLastIntegratedMeasurement("Integrated scan stopped at " + DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss tt") + ".");
            }
            m_CurrentScan.IsRunning = false;
            FIDService.IntegratedScanInitiated = false;
            // Waits a tenth of the polling interval plus 100 ms, e.g. 1100 ms for a 10 s interval,
            // which is about one sleep slice of the thread.
            m_evtPollingExited.WaitOne((m_pollingInterval / 10) + 100, false);

			// Reset the state
			m_readingState = ReadingStateEnum.None;

            // Stop the auto-save thread
            this.StopAutoSaveThread();
        }

		#endregion

        #region private methods

		/// <summary>
		/// Builds one integrated measurement per polling cycle. Each cycle sleeps in ten slices;
		/// after each slice, an invalid reading with status 3 is counted and tolerated, while an
		/// invalid reading with any other status stops the scan at once. Ten status-3 slices in one
		/// cycle make one bad cycle, and two bad cycles in a row end the scan.
		/// </summary>
		private void EnginePolling_Integrated()
        {
            m_evtPollingExited.Reset();
            int numConsecutiveInvalidReadings = 0;

            while (m_continuePolling)
            {
                // Counts the status-3 invalid slices in this cycle; it reaches 10 only when every
                // slice was invalid.
                int feedbackCounter = 0;

                for (int i = 1; i <= 10; i++)
                {
                    if (m_continuePolling)
                    {
                        Thread.Sleep(m_pollingInterval / 10);

                        if (!m_eng.LastReading.IsValid)
                        {
                            // Reading CurrentReading here can also play alarm audio.
                            if (CurrentReading.Status == 3)
                            {
                                ++feedbackCounter;
                                // This only happens on the tenth slice, so each fully invalid
                                // cycle adds one.
                                if (feedbackCounter >= 10)
                                {
                                    ++numConsecutiveInvalidReadings;
                                }

                                // e.g. with 1000 ms slices, two straight 10-second cycles of
                                // status-3 readings end the scan after about 20 s.
                                if (numConsecutiveInvalidReadings >= 2)
                                {
                                    m_continuePolling = false;
                                    LoggingService.Log('I', "EnginePolling LastReading was not valid for a complete ScanPolling Interval. CurrentScan.IsRunning = False");
                                    LoggingService.Log('I', string.Format("CurrentReading.Status[{0}], IsSensorConnected[{1}], IsFlameout[{2}]",
                                        m_eng.LastReading.Status,
                                        m_eng.LastReading.IsSensorConnected,
                                        m_eng.LastReading.IsSensorFlameOut));
                                    break;
                                }
                                else
                                {
                                    // Moves on to the next slice of this cycle.
                                    continue;
                                }
                            }
                            else
                            {
                                m_continuePolling = false;
                                LoggingService.Log('I', "EnginePolling LastReading is NOT valid. About to break out of loop. CurrentScan.IsRunning to False");
                                LoggingService.Log('I', string.Format("CurrentReading.Status[{0}], IsSensorConnected[{1}], IsFlameout[{2}]",
                                    m_eng.LastReading.Status,
                                    m_eng.LastReading.IsSensorConnected,
                                    m_eng.LastReading.IsSensorFlameOut));
                                break;
                            }
                        }
                    }
                }

                if (feedbackCounter < 10)
                {
                    // If the counter fluctuates from valid, to sensor switched, back to valid, etc., we need to reset this.
                    // It should only reach max when the number of consecutive invalid readings are returned.
                    numConsecutiveInvalidReadings = 0;
                }

                // A stop raised in the slice loop, or by a Stop call, skips building a measurement
                // for this cycle.
                if (m_continuePolling)
				{
                    switch (m_readingState)
                    {
                        case ReadingStateEnum.Integrated:
                            // Both conditions must hold; a cleared InCapture, as
                            // StopIntegratedScan leaves it, or an invalid reading leads to the
                            // else branch below.
                            if (m_eng.InCapture && m_eng.LastReading.IsValid)
                            {
                                // InCapture is false while the engine's count, average and maximum
                                // are read, and it is set true again after the try block whether
                                // or not building the measurement threw.
                                m_eng.InCapture = false;

                                try
                                {
                                    Measurement integratedMeasurement = new Measurement();

                                    // Find the highest PPM reading over the entire capture
                                    if (m_eng.CaptureItemCount == 0)
                                    {
                                        //indicate no valid readings were available over the integrated monitoring
                                        //interval so the user doesn't think they are getting a valid zero reading
                                        integratedMeasurement.PPM = Double.MinValue;
                                    }
                                    else
                                    {
                                        // The flag captured at scan start picks average or maximum
                                        // for this value.
                                        integratedMeasurement.PPM = (m_useAveragedIntegratedReadings ? m_eng.CaptureAveragePPM : m_eng.CaptureMaxPPM);
                                    }

                                    integratedMeasurement.TimeStamp = DateTime.Now;
                                    integratedMeasurement.Lat = PositionService.Lat;
                                    integratedMeasurement.Lon = PositionService.Lon;

                                    integratedMeasurement.HDOP = PositionService.HDOP;
                                    integratedMeasurement.VDOP = PositionService.VDOP;
                                    integratedMeasurement.PDOP = PositionService.PDOP;
                                    integratedMeasurement.SatellitesUsed = PositionService.SatsUsed;
                                    integratedMeasurement.UTC = PositionService.UTC_String;

                                    double easting = integratedMeasurement.Easting;
                                    double northing = integratedMeasurement.Northing;
                                    FastMapService.TransformFromWGS84(integratedMeasurement.Lat, integratedMeasurement.Lon, ref easting, ref northing);
                                    integratedMeasurement.Easting = easting;
                                    integratedMeasurement.Northing = northing;
                                    integratedMeasurement.BackgroundOffsetPPM = FIDService.BackgroundOffsetPPM;
                                    // Stores the instantaneous exceedance level in force at this
                                    // moment, offset included.
                                    integratedMeasurement.ExceedancePPM = FIDService.InstantExceedancePPM;
                                    integratedMeasurement.SiteTeam = m_CurrentScan.SiteEventHeader.SiteTeam;
                                    integratedMeasurement.Elevation = PositionService.Elevation;

                                    // Unlike the PPM choice above, this flag is read from the
                                    // settings again here, so it can differ if the setting changed
                                    // during the scan.
                                    integratedMeasurement.UsedAveragedIntegratedReadings = UserSettingsService.Settings.Integrated_UseAveragedIntegratedReadings;

                                    // Save the Surveyed Sample info
                                    integratedMeasurement.Sample.SampleReading = integratedMeasurement.PPM.ToString();
                                    // The sample record keeps the PPM as text, so the
                                    // Double.MinValue placeholder is stored in text form too.
                                    integratedMeasurement.Sample.CurrentReading = integratedMeasurement.PPM.ToString();
                                    integratedMeasurement.Sample.TimeStamp = integratedMeasurement.TimeStamp;
                                    integratedMeasurement.Sample.Comment = integratedMeasurement.Comment;
                                    integratedMeasurement.Sample.Background = integratedMeasurement.BackgroundOffsetPPM;

                                    // An exception while building or adding the measurement is
                                    // logged and this cycle's measurement is lost, but the scan
                                    // keeps running.
                                    m_CurrentScan.AddIntegratedMeasurement(integratedMeasurement);
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.Log('E', "EnginePolling_Integrated: Measurement not added to integrated scan list. Encountered exception - " + ex.Message);
                                }
                                m_eng.InCapture = true;
                            }
                            else
                            {
                                // An invalid reading with status 3 leaves the scan going to try
                                // again next cycle; anything else stops it.
                                if (CurrentReading.Status != 3)
                                {
                                    LoggingService.Log('I', string.Format("GOING TO STOP THE SCAN: InCapture:{0} && LastReading.IsValid:{1}",
                                        m_eng.InCapture, m_eng.LastReading.IsValid));
                                    m_CurrentScan.IsRunning = false; // User manually stopped the scan
                                    m_continuePolling = false;
                                }
                            }
                            break;
                    }
                }
            }

            // Reset the state
            m_readingState = ReadingStateEnum.None;
            // Every exit from the loop ends here, so engine capture and the scan's running flag
            // are cleared and the exit event is released for StopIntegratedScan.
            LoggingService.Log('I', string.Format("EnginePolling exiting. CurrentReading.Status[{0}], IsSensorConnected[{1}], IsFlameout[{2}]",
                m_eng.LastReading.Status,
                m_eng.LastReading.IsSensorConnected,
                m_eng.LastReading.IsSensorFlameOut));
            m_eng.InCapture = false;
            m_CurrentScan.IsRunning = false;
            m_evtPollingExited.Set();
        }

        /// <summary>
        /// Serves both background and response-time captures, chosen by m_readingState. Each pass
        /// checks the latest engine reading once, then sleeps the interval in ten slices unless
        /// that pass ended the capture.
        /// </summary>
        private void EnginePolling()
        {
            m_evtPollingExited.Reset();

            int invalidReadings = 0;            // Counter for invalid polling for background and response time readings
            while (m_continuePolling)
            {
                // An invalid status-3 reading is retried every 100 ms without touching the
                // capture; on the tenth try the counter resets and the pass goes ahead with the
                // reading as it is.
                if (!m_eng.LastReading.IsValid && CurrentReading.Status == 3)
                {
                    invalidReadings++;
                    if (invalidReadings < 10)
                    {
                        Thread.Sleep(100);
                        continue;
                    }
                }
                invalidReadings = 0;

                switch (m_readingState)
                {
                    case ReadingStateEnum.Background:
                        SensorReading sr = null;
                        sr = m_eng.LastReading;
                        // Each valid reading adds to a running mean, e.g. readings of 2, 4 and 6
                        // give a total of 12, a count of 3, an average of 4 and a high of 6.
                        if (sr.IsValid)
                        {
                            m_RunningPPMCount += 1;
                            m_RunningPPMTotal += sr.PPM;
                            m_backgroundAverage = (m_RunningPPMTotal / m_RunningPPMCount);
                            if (sr.PPM > m_backgroundHigh)
                            {
                                m_backgroundHigh = sr.PPM;
                            }

                            // The window end is only checked on a valid reading, so the capture
                            // completes on the first valid reading at or after the end time.
                            if (BackgroundSecondsRemaining <=0)
                            {
                                m_captureComplete = true;
                                m_continuePolling = false;
                            }
                        }
                        else
                        {
                            if (CurrentReading.Status == 3)
                            {
                                // Inside the switch, this continue restarts the while loop and
                                // skips the sleep, so the status-3 retry check above runs again.
                                continue;
                            }
                            else
                            {
                                LoggingService.Log('I', string.Format("GOING TO STOP THE BACKGROUND SCAN: m_eng.LastReading.IsValid:{0}, LastReading.IsValid:{1}",
                                    m_eng.LastReading.IsValid, sr.IsValid));
                                // Any other invalid reading ends the background capture without
                                // marking it complete.
                                m_continuePolling = false;
                            }
                        }
                        break;

                    case ReadingStateEnum.ResponseTime:
                        if (m_eng.LastReading.IsValid)
                        {
                            // The first valid reading at or above the target completes the
                            // capture, and the elapsed seconds are still stored for that reading
                            // below.
                            if (m_eng.LastReading.PPM >= m_TargetPPM)
                            {
                               m_captureComplete = true;
                               m_continuePolling = false;
                            }

                            TimeSpan elapsedTimeResponse = DateTime.Now.Subtract(m_ResponseTimeStartTime);
                            m_responseTimeSeconds = (Int32)elapsedTimeResponse.TotalSeconds;
                        }
                        else
                        {
                            // An invalid reading stops the response-time capture without
                            // completion; status-3 readings only get here after the ten retries
                            // above.
                            m_continuePolling = false;
                        }
                        break;
                }

                // Sleep for the interval, in 1/10th intervals
                // so that we can respond more quickly when we
                // are signaled to exit

                for (int i = 1; i <= 10; i++)
                {
                    // Once a pass has ended the capture, the remaining slices are skipped, so the
                    // thread exits without waiting out the interval.
                    if (m_continuePolling)
                        Thread.Sleep(m_pollingInterval / 10);
                }
            }
            // Reset the state
            m_readingState = ReadingStateEnum.None;
            // Signals any Stop method waiting on the shared exit event.
            m_evtPollingExited.Set();
        }	
		
		/// <summary>
        /// Start the Auto-Save Thread
        /// </summary>
        public void StartAutoSaveThread()
        {
            try
            {
                // A running worker is stopped first, with a wait of up to the slice plus 100 ms
                // (600 ms at 500), before a new one starts.
                if (m_continueAutoSave)
                {
                    m_continueAutoSave = false;
                    m_evtAutoSaveThreadExited.WaitOne(m_autosaveRefreshInterval + 100, false);
                }
                // After the block above the flag is false, so this branch always starts a new
                // worker.
                if (!m_continueAutoSave)
                {
                    // The slice length is set before the worker starts, because the worker divides
                    // the save interval by it.
                    m_autosaveRefreshInterval = 500;
                    // Start the polling thread
                    m_continueAutoSave = true;
                    m_autoSaveThread = new Thread(new ThreadStart(this.AutoSaveThreadWorker));
                    m_autoSaveThread.Priority = ThreadPriority.BelowNormal;
                    m_autoSaveThread.Name = "AutoSaveThreadWorker Thread";
                    m_autoSaveThread.Start();
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Stop the Auto-Save Thread
        /// </summary>
        public void StopAutoSaveThread()
        {
            try
            {
                // Waits only if a worker is flagged running, and the wait is bounded by the slice
                // plus 100 ms.
                if (m_continueAutoSave)
                {
                    m_continueAutoSave = false;
                    // Wait for the thread to exit
                    m_evtAutoSaveThreadExited.WaitOne(m_autosaveRefreshInterval + 100, false);
                }
            }
            catch (Exception) 
            {}
        }

        /// <summary>
        /// Starts the AutoSaveScan thread. This thread will automatically save the scan after every user-defined
        /// interval of minutes.
        /// </summary>
        private void AutoSaveThreadWorker()
        {
            try
            {
                m_evtAutoSaveThreadExited.Reset();

                // Minutes between saves; 0 or int.MinValue falls back to 1 minute.
                int minAutoSaveInterval = UserSettingsService.Settings.AutoSaveInterval;
                if (minAutoSaveInterval == 0 || minAutoSaveInterval == int.MinValue)
                {
                    minAutoSaveInterval = 1;
                }

                // Number of 500 ms slices per save, e.g. 5 minutes gives 300000 / 500 = 600
                // slices, so a stop is seen within one slice.
                int autoSaveIntervalCount = (minAutoSaveInterval * 60 * 1000) / m_autosaveRefreshInterval;
                while (m_continueAutoSave)
                {
                    // The first save happens as soon as the worker starts, then again after each
                    // full interval.
                    CurrentScan.AutoSaveToXML();

                    for (int i = 1; i <= autoSaveIntervalCount; i++)
                    {
                        if (m_continueAutoSave)
                        {
                            Thread.Sleep(m_autosaveRefreshInterval);
                        }
                    }
                }

                m_evtAutoSaveThreadExited.Set();
            }
            catch (Exception ex)
            {
                // An exception from a save or from reading the settings ends the worker, and its
                // message is logged.
                LoggingService.Log('E', "Auto save thread exited with an exception: " + ex.Message);
            }
        }
        
        #endregion

		 #region INorlanorPlugInImplementation

        public bool ConfigurePlugIn()
        {
            // Nothing to configure, so the host always gets success.
            return true;
        }

        public string PlugInKey
        {
            get;
            set;
        }

        public bool StartPlugIn()
        {

			// Looks up the engine by its plug-in key and casts it; every reading property and
			// capture method goes through m_eng, so this must run first.
			m_eng = (FIDEngine)(NorlanorCore.Instance.GetPlugIn("FIDEngine"));
            return true;
        }

        public bool StopPlugIn()
        {
            // Ends auto-save and position tracking; the tracking setter also waits for its thread
            // and marks the last breadcrumb as a stop point.
            StopAutoSaveThread();
            TrackPositionBreadcrumbs = false;
            return true;
        }
        #endregion

        #region Dispose Implementation
        /// <summary>
        /// Empty in this class; a derived class can override it to release its own resources.
        /// </summary>
        protected virtual void Dispose(bool Disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
