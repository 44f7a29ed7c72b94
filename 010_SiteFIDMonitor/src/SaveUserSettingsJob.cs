using Norlanor;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Takes the sensor and GNSS settings edited on the settings copy
    /// (PrepSettingsJob.TempUserSettings) into the program's settings and saves them to
    /// UserSettings.xml. Only these are taken, as the copy lacks what Clone leaves out (the licence
    /// key, the global site configuration). A changed sensor is connected afresh.
    /// </summary>
    public class SaveUserSettingsJob : HeadlessJob
    {
        private UserSettings m_TempUserSettings;
        public UserSettings TempUserSettings
        {
            get { return m_TempUserSettings; }
            set { m_TempUserSettings = value; }
        }

        public override void Start()
        {
            UserSettings settings = UserSettingsService.Settings;
            UserSettings edited = m_TempUserSettings;
            bool sensorChanged = !settings.UsesSameSensorAs(edited);

            settings.SensorDeviceName = edited.SensorDeviceName;
            settings.SelectedWDA = edited.SelectedWDA;
            settings.SensorBTName = edited.SensorBTName;
            settings.SensorBTAddress = edited.SensorBTAddress;
            settings.SensorBTNameFilter = edited.SensorBTNameFilter;
            settings.LastUsedSiteFIDSensorBTAddress = edited.LastUsedSiteFIDSensorBTAddress;
            settings.LastUsedTVASensorBTName = edited.LastUsedTVASensorBTName;
            settings.LastUsedTVA2020SensorBTName = edited.LastUsedTVA2020SensorBTName;
            settings.LastUsedIRwinSensorBTName = edited.LastUsedIRwinSensorBTName;
            settings.DefaultGNSSContact = edited.DefaultGNSSContact.Clone();
            UserSettingsService.Save();

            if (sensorChanged)
            {
                NorlanorCore.Instance.GetPlugIn("FIDEngine").StartPlugIn();
            }
            SetState("Done");
        }
    }
}
