/*
 * Defines small workflow jobs that each override Start to perform one side effect and then report
 * a state name through SetState, which the workflow uses to choose the next step. The side effects
 * are starting auto-save, saving last-used scan settings, rebooting, shutting down, checking the
 * loaded job and stopping sensor polling. Several jobs read or write the shared
 * UserSettingsService.Settings. PrepSettingsJob exposes a clone of those settings.
 * EndSensorPollingJob takes a settings object and compares it with the current settings to decide
 * whether the sensor connection must be torn down.
 */
using System;
using Norlanor.Workflow.Jobs;
using Norlanor;
using System.Windows.Forms;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;

namespace SiteFID_Monitor
{
    /// <summary>
    /// This job is used to start the auto save thread.
    /// </summary>
    public class StartAutoSaveJob : HeadlessJob
    {
        public override void Start() 
        {
            try
            {
                // The plug-in is looked up by name and cast. A missing or differently typed
                // plug-in ends in the catch, which only logs, so the job still reports Done.
                FIDService service = (FIDService)Norlanor.NorlanorCore.Instance.GetPlugIn("FIDService");
                service.StartAutoSaveThread();
            }
            catch (Exception ex) 
            {
                LoggingService.Log(LoggingService.Priority.Error, "Auto save thread did not stop due to the following exception:" + ex.Message);
            }
            // Reached after both success and failure.
            SetState("Done");
        }
    }

    public class SaveLastUsedScanSettingsJob : HeadlessJob
    {
        private SiteEventHeader m_siteEventHeader;
        public SiteEventHeader SiteEventHeader
        {
            get { return m_siteEventHeader; }
            set { m_siteEventHeader = value; }
        }

        public override void Start() 
        {
            // SiteEventHeader and its Site, SiteTeam and SiteGrid must be set before Start.
            // Otherwise a NullReferenceException escapes and no state is set.
            UserSettingsService.Settings.LastUsedSiteID = SiteEventHeader.Site.ID;
            UserSettingsService.Settings.LastUsedSiteName = SiteEventHeader.Site.Name;
            UserSettingsService.Settings.LastUsedSiteEvent = SiteEventHeader.Event;
            UserSettingsService.Settings.LastUsedSiteTeam = SiteEventHeader.SiteTeam.Name;
            UserSettingsService.Settings.LastUsedSiteGrid = SiteEventHeader.SiteGrid.ID;
            UserSettingsService.Settings.PeriodObject = SiteEventHeader.PeriodObject;
            // Save runs once after all six fields are assigned, so the persisted settings all come
            // from one header.
            UserSettingsService.Save();
            SetState("Done");
        }
    }

    public class RebootControllerJob : HeadlessJob
    {
        public override void Start()
        {
            try
            {
                // Any exception from the native call is swallowed, so the job still reaches Done.
                NativeMethods.SetSystemPowerState("reboot", NativeMethods.POWER_STATE_RESET, 4096);
            }
            catch
            {
            }
            SetState("Done");
        }
    }

    public class PrepSettingsJob : HeadlessJob
    {
        public UserSettings TempUserSettings
        {
            // Each read calls Clone on the current settings, so every access returns a new Clone
            // result rather than one shared snapshot.
            get { return (UserSettings)UserSettingsService.Settings.Clone(); }
        }

        public override void Start()
        {
            SetState("Done");
        }
    }

    public class ExitAppJob : HeadlessJob
    {
        public override void Start()
        {
            NorlanorCore.Instance.ShutDownApplication();
            SetState("Done");
        }
    }

    public class EnsureJobIsCurrent : HeadlessJob
    {
        private SiteEventHeader m_siteEventHeader;
        public SiteEventHeader SiteEventHeader
        {
            get { return m_siteEventHeader; }
            set { m_siteEventHeader = value; }
        }

        /// <summary>
        /// Checks whether the in-memory loaded job matches the master file
        /// of the active header; if not, the job is reloaded from file.
        /// </summary>
        public override void Start()
        {
            // InMemoryLoadedJob and its LoadedReferenceFile must be non-null. The stored file name
            // must equal the master file name plus ".exml". For example, master "Site12" matches
            // only "Site12.exml", and anything else leads to the LoadFromFile state.
            if (FIDService.InMemoryLoadedJob.LoadedReferenceFile.FileName.CompareTo(SiteEventHeader.MasterFileName + ".exml") != 0)
            {
                SetState("LoadFromFile");
            }
            else 
            {
                SetState("Done");
            }
        }
    }

    /// <summary>
    /// This job is used to end current sensor polling when the sensor device changed.
    /// </summary>
    public class EndSensorPollingJob : HeadlessJob
    {
        private UserSettings m_TempUserSettings;
        public UserSettings TempUserSettings
        {
            get { return m_TempUserSettings; }
            set { m_TempUserSettings = value; }
        }

        public override void Start()
        {
            //If the Sensor Device (kind, address or WDA mode) did not change, get out.
            if (TempUserSettings.UsesSameSensorAs(UserSettingsService.Settings))
            {
                SetState("Done");
                return;
            }

            //If the Sensor Device DID change, end the current polling. 
            //Port/Format combination may have changed.
            try
            {
                FIDEngine sensorEngine = (FIDEngine)NorlanorCore.Instance.GetPlugIn("FIDEngine");
                // A null or disconnected engine needs no teardown, so the job goes straight to
                // Done.
                if (sensorEngine != null && sensorEngine.IsConnected)
                {
                    sensorEngine.StopPolling();
                    // Checked again because StopPolling may already have ended the connection.
                    if (sensorEngine.IsConnected) 
                    {
                        sensorEngine.Disconnect();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.Log(LoggingService.Priority.Error, "Error while tring to end the existing connection:" + ex.Message);
                // Rethrown after logging, so Done is not set when teardown fails and the exception
                // reaches the caller.
                throw;
            }
            SetState("Done");
        }

    }
}
