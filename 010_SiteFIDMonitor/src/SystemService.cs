/*
 * Turns device status (power source, battery, phone radio and signal, clock, user notices) into
 * change notifications for a Norlanor plug-in host. It also exposes the Bluetooth radio mode and
 * the executing assembly's version. Three SystemState watchers and the device manager's
 * PowerResumed event all feed OnPropertyChanged, which raises PropertyChanged and
 * PropertyStateChanged with a property name. Listeners then read the matching getter, which
 * queries the device live. StartPlugIn or StartEngine repeats the power setup after construction,
 * and StartPlugIn also decides whether the device is a Nomad.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.ComponentModel;
using Microsoft.WindowsMobile.Status;
using Microsoft.WindowsMobile.Configuration;
using Norlanor;
using Norlanor.Configuration;
using Brimeto.LandSurveyMobile.Common;

namespace SiteFID_Monitor
{
    public class SystemService : INorlanorPlugIn, IDisposable
    {
        #region Properties

        private bool m_HasGPS = false;
        private int m_GPSSignal = -1;
        private bool m_currentDeviceIsNomad = true;

        private string m_notification;
        public string Notification
        {
            get { return m_notification; }
        }

        private bool m_startEngineOnLoad;
        public bool StartEngineOnLoad
        {
            get
            {
                return m_startEngineOnLoad;
            }
            set
            {
                m_startEngineOnLoad = value;
            }
        }

        private string m_engineName;
        public string EngineName
        {
            get
            {
                return m_engineName;
            }
            set
            {
                m_engineName = value;
            }
        }

        private string m_engineAssembly;
        public string EngineAssembly
        {
            get
            {
                return m_engineAssembly;
            }
            set
            {
                m_engineAssembly = value;
            }
        }

        private string m_engineType;
        public string EngineType
        {
            get
            {
                return m_engineType;
            }
            set
            {
                m_engineType = value;
            }
        }

        #endregion
        #region Events

        // This is the reason SystemStateService exists. State values can only be read. Properties can also be set,
        // so we are exposing both State and System properties in order to monitor all of them for change notifications.
        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);
        /// <summary>
        /// Within this class the nested delegate hides the System.ComponentModel delegate of the
        /// same name, so handlers must match the nested signature.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        public delegate void PropertyStateChangedEventHandler(object sender, PropertyStateChangedEventHandlerArgs args);
        public event PropertyStateChangedEventHandler PropertyStateChanged;

        public enum ChangedTypeEmum
        {
            PropertyChanged = 0,
            StateChanged = 1
        }
        /// <summary>
        /// Arguments for PropertyStateChanged; the constructor leaves ChangedType at its default,
        /// PropertyChanged (0).
        /// </summary>
        public class PropertyStateChangedEventHandlerArgs
        {
            public PropertyStateChangedEventHandlerArgs(string propertyName, string stateName)
            {
                this.PropertyName = propertyName;
                this.StateName = stateName;
            }
            public ChangedTypeEmum ChangedType { get; set; }

            public string PropertyName { get; set; }
            public string StateName { get; set; }
        }

        /// <summary>
        /// Raises both events for one name, PropertyChanged first and then PropertyStateChanged.
        /// StateName is null and ChangedType keeps its default, so the second event carries the
        /// same information as the first.
        /// </summary>
        private void OnPropertyChanged(string PropertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
            }

            PropertyStateChangedEventHandlerArgs args = null;
            args = new PropertyStateChangedEventHandlerArgs(PropertyName, null);
            if (PropertyStateChanged != null)
            {
                PropertyStateChanged(this, args);
            }
        }

        #endregion
        #region Constructors

        /// <summary>
        /// Assigning through the wrapper properties subscribes each SystemState's Changed handler.
        /// No outside handler can be attached while the constructor runs, so the notification
        /// raised by InitializePowerManager here reaches no listener; the calls in StartEngine and
        /// StartPlugIn raise it again after handlers can exist.
        /// </summary>
        public SystemService()
        {
            State_PhoneRadioOff = new SystemState(SystemProperty.PhoneRadioOff); // bool
            State_PhoneSignalStrength = new SystemState(SystemProperty.PhoneSignalStrength); // int 
            State_Time = new SystemState(SystemProperty.Time); // System.DateTime 

            InitializePowerManager();
        }

        #endregion
        #region Bluetooth
        [DllImport("BthUtil.dll", SetLastError = true, CharSet = CharSet.Auto)]
        static extern int BthGetMode(ref BTRadioStateEnum dwMode);

        [DllImport("BthUtil.dll", SetLastError = true, CharSet = CharSet.Auto)]
        static extern int BthSetMode(BTRadioStateEnum dwMode);

        public enum BTRadioStateEnum
        {
            OFF = 0,
            CONNECTABLE = 1,
            DISCOVERABLE = 2
        }
        
        /// <summary>
        /// Static, so it reads and sets the radio through BthUtil.dll without an instance. The
        /// getter starts from OFF and returns whatever BthGetMode wrote into the reference.
        /// </summary>
        public static BTRadioStateEnum BluetoothRadioState
        {
            get
            {
                BTRadioStateEnum radioState = BTRadioStateEnum.OFF;
                int ret = BthGetMode(ref radioState);
                return radioState;
            }
            set
            {
                BthSetMode(value);
            }
        }

        #endregion
        #region Power

        /// <summary>
        /// Read from the device manager on each access, so the value is current when a listener
        /// responds to an "OnACPower" notification.
        /// </summary>
        public bool OnACPower { get { return Norlanor.NorlanorCore.Instance.DeviceManager.POWER_OnACPower; } }

        public int BatteryPct { get { return Norlanor.NorlanorCore.Instance.DeviceManager.POWER_BatteryPct; } }

        /// <summary>
        /// Subscribes to PowerResumed, then raises one notification for the current power source:
        /// "OnACPower" on mains power, otherwise "BatteryPct". On battery, listeners are pointed at
        /// the percentage rather than the power flag.
        /// </summary>
        private void InitializePowerManager()
        {
            // Note: Setting of properties will be revisited if adding controls.
            NorlanorConfig configOverwrite = new NorlanorConfig();
            configOverwrite.NotifyOnPowerStateTransitions = true;
            Norlanor.NorlanorCore.Instance.DeviceManager.PowerResumed += new EventHandler(DeviceManager_PowerResumed);

            if (Norlanor.NorlanorCore.Instance.DeviceManager.POWER_OnACPower)
            {
                OnPropertyChanged("OnACPower");
            }
            else
            {
                OnPropertyChanged("BatteryPct");
            }
        }

        /// <summary>
        /// After a resume the source may have changed, so the same rule picks the name again. For
        /// example, a device unplugged while suspended raises "BatteryPct" on wake.
        /// </summary>
        void DeviceManager_PowerResumed(object sender, EventArgs e)
        {
            if (Norlanor.NorlanorCore.Instance.DeviceManager.POWER_OnACPower)
            {
                OnPropertyChanged("OnACPower");
            }
            else
            {
                OnPropertyChanged("BatteryPct");
            }
        }

        private void DeactivatePowerManager()
        {
        }
        #endregion
        #region System Time State
        private SystemState withEventsField_State_Time;
        /// <summary>
        /// The setter detaches the handler from the old SystemState before it attaches one to the
        /// new one, so swapping watchers never leaves two handlers on one instance. Assigning null
        /// only detaches.
        /// </summary>
        private SystemState State_Time
        {
            get { return withEventsField_State_Time; }
            set
            {
                if (withEventsField_State_Time != null)
                {
                    withEventsField_State_Time.Changed -= State_Time_Changed;
                }
                withEventsField_State_Time = value;
                if (withEventsField_State_Time != null)
                {
                    withEventsField_State_Time.Changed += State_Time_Changed;
                }
            }
        }

        /// <summary>
        /// Raises "Time", not "SystemTime", so listeners must match on "Time" and then read
        /// SystemTime.
        /// </summary>
        private void State_Time_Changed(object sender, ChangeEventArgs args)
        {
            OnPropertyChanged("Time");
        }

        /// <summary>
        /// Reads the clock when the getter is called, not the value carried by the change event.
        /// </summary>
        public DateTime SystemTime
        {
            get
            {
                return DateTime.Now;
            }
        }
        public bool CurrentDeviceIsNomad
        {
            get { return m_currentDeviceIsNomad; }
        }
        #endregion
        #region Phone Signal
        private SystemState withEventsField_State_PhoneSignalStrength;
        private SystemState State_PhoneSignalStrength
        {
            get { return withEventsField_State_PhoneSignalStrength; }
            set
            {
                if (withEventsField_State_PhoneSignalStrength != null)
                {
                    withEventsField_State_PhoneSignalStrength.Changed -= State_PhoneSignalStrength_Changed;
                }
                withEventsField_State_PhoneSignalStrength = value;
                if (withEventsField_State_PhoneSignalStrength != null)
                {
                    withEventsField_State_PhoneSignalStrength.Changed += State_PhoneSignalStrength_Changed;
                }
            }
        }

        /// <summary>
        /// Signal changes and radio on/off changes both raise "PhoneSignal", because both feed the
        /// single PhoneSignal getter.
        /// </summary>
        private void State_PhoneSignalStrength_Changed(object sender, ChangeEventArgs args)
        {
            OnPropertyChanged("PhoneSignal");
        }

        private SystemState withEventsField_State_PhoneRadioOff;
        private SystemState State_PhoneRadioOff
        {
            get { return withEventsField_State_PhoneRadioOff; }
            set
            {
                if (withEventsField_State_PhoneRadioOff != null)
                {
                    withEventsField_State_PhoneRadioOff.Changed -= State_PhoneRadioOff_Changed;
                }
                withEventsField_State_PhoneRadioOff = value;
                if (withEventsField_State_PhoneRadioOff != null)
                {
                    withEventsField_State_PhoneRadioOff.Changed += State_PhoneRadioOff_Changed;
                }
            }
        }

        private void State_PhoneRadioOff_Changed(object sender, ChangeEventArgs args)
        {
            OnPropertyChanged("PhoneSignal");
        }

        /// <summary>
        /// The getter reads the static SystemState properties directly, not the watcher instances.
        /// </summary>
        public int PhoneSignal
        {
            get
            {
                int signal = 0;

                // -1 for phone inactive
                // 0 to 5 for signal strength
                // 252 for no signal
                if (SystemState.PhoneRadioOff || !SystemState.PhoneRadioPresent || !SystemState.PhoneGprsCoverage)
                {
                    signal = -1;
                }
                else
                {
                    signal = SystemState.PhoneSignalStrength;
                }

                return signal;
            }
        }
        #endregion
        #region GPS
        public bool HasGPS
        {
            get { return m_HasGPS; }
        }

        public int GPSSignal
        {
            get { return m_GPSSignal; }
        }
        #endregion

        #region Notify Message
        /// <summary>
        /// A null or empty message keeps the previous notification, but the event still fires. For
        /// example, NotifyUser("Saved") followed by NotifyUser("") raises "Notification" twice, and
        /// Notification reads "Saved" both times.
        /// </summary>
        public void NotifyUser(string Message)
        {
            if (!String.IsNullOrEmpty(Message))
            {
                m_notification = Message;
            }
            OnPropertyChanged("Notification");
        }

        #endregion
        #region INorlanorPlugIn members
        /// <summary>
        /// Always reports success, so the host always proceeds to start the engine.
        /// </summary>
        public bool ConfigureEngine()
        {
            return true;
        }

        /// <summary>
        /// Differs from StartPlugIn by not refreshing the Nomad flag.
        /// </summary>
        public void StartEngine()
        {
            InitializePowerManager();
        }

        public void StopEngine()
        {
            DeactivatePowerManager();
        }

        public bool ConfigurePlugIn()
        {
            return true;
        }

        public string PlugInKey { get; set; }

        /// <summary>
        /// Repeats the power setup that the constructor already ran, so the first notification is
        /// raised after the host can have attached handlers.
        /// </summary>
        public bool StartPlugIn()
        {
            InitializePowerManager();
            // Only the Nomad model counts. The flag stays true until this line has run.
            m_currentDeviceIsNomad = Brimeto.LandSurveyMobile.Common.MobileDeviceProperties.DeviceModel == DeviceModel.Nomad;
            return true;
        }

        public bool StopPlugIn()
        {
            DeactivatePowerManager();
            return true;
        }

        public void Dispose()
        {
        }
        #endregion

        public string Version_EXE
        {
            get { return Assembly.GetExecutingAssembly().GetName().Version.ToString(); }
        }
	}
}
