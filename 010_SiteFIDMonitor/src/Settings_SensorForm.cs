/*
 * Settings screen for choosing the sensor instrument. It also hosts static helpers that resolve a
 * Bluetooth virtual COM port to a device address and then a device name through the Windows
 * registry. TempUserSettings must be assigned before InitializeData runs, since both
 * InitializeData and OnSave read it without a null check. The action bar's save and cancel buttons
 * end the screen with the workflow states "Save" and "Done". While the screen is active, a
 * background thread idles until deactivation, and a 200 ms timer advances a GPS-status animation
 * counter exposed through AnimationSequence and refreshes the header panel.
 */
using System;

using Norlanor;
using Norlanor.Forms;
using Norlanor.Workflow;

using System.Windows.Forms;
using System.Threading;

namespace SiteFID_Monitor
{
    public class Settings_SensorForm : NorlanorScreen
    {
        /// <summary>
        /// Found in InitializeData through the "dp_Action" attribute; it stays null if there is no
        /// such panel.
        /// </summary>
        private UIPanel m_actionBar;
        /// <summary>
        /// Backing field for the m_AnimationTimer property, whose setter wires the Tick handler.
        /// </summary>
        private System.Windows.Forms.Timer withEventsField_m_AnimationTimer;
        /// <summary>
        /// Current animation frame: 0 when idle, 1 to 15 for cycling bands per signal level, 21 to
        /// 25 for fixed frames, and -1 for a missing or unknown signal.
        /// </summary>
        private int m_animationSequence = 0;
        private int m_animationLength = 3;

        /// <summary>
        /// Worker thread for the current activation; the reference is dropped on deactivation.
        /// </summary>
        private Thread m_workThread = null;
        /// <summary>
        /// True from activation until DoWork sees the cancel flag; once it is false, the timer
        /// stops itself.
        /// </summary>
        private bool m_working = false;
        private bool m_cancel = false;
        private bool m_hasError = false;
        private bool m_pauseWhenComplete = false;

        private UIPanel m_gps_Header;

        private UserSettings m_TempUserSettings;
        public UserSettings TempUserSettings
        {
            get { return m_TempUserSettings; }
            set { m_TempUserSettings = value; }
        }

        public Settings_SensorForm(string BlueprintFilePath) : base(BlueprintFilePath)
        {
            // Assigning through the property hooks m_AnimationTimer_Tick; the timer stays disabled
            // until OnActivated.
            m_AnimationTimer = new System.Windows.Forms.Timer();
            m_AnimationTimer.Interval = 200;
            m_animationLength = 3;
        }

        #region EVENT HANDLERS
        private void m_actionBar_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            // Names are compared in lower case, so "BTN_Save" also matches; clicks on any other
            // field are ignored.
            switch (e.Field.Name.ToLower())
            {
                case "btn_cancel":
                    OnCancel();
                    break;
                case "btn_save":
                    OnSave();
                    break;
            }
        }
        #endregion

        protected override void InitializeData()
        {            
            base.InitializeData();

            // Get the reference to the action bar and attach an event handler
            m_actionBar = (UIPanel)GetExtendedAttribute(@"dp_Action");
            // Without the panel, button clicks are simply not handled.
            if (m_actionBar != null)
            {
                m_actionBar.FieldClicked += new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);
            }

            // May be null; the tick handler checks before refreshing it.
            m_gps_Header = (UIPanel)GetExtendedAttribute(@"dp_Header");

            // Remember the Bluetooth name of the current sensor, to help make the reconnect process faster for the next time
            if (TempUserSettings.SensorDeviceName == @"TVA1000")
            {
                // Device names are compared case-sensitively. Only TVA1000, TVA2020 and IRwin
                // record their Bluetooth name here, and any other device changes nothing.
                TempUserSettings.LastUsedTVASensorBTName = TempUserSettings.SensorBTName;
            }
            else if (TempUserSettings.SensorDeviceName == @"TVA2020")
            {
                TempUserSettings.LastUsedTVA2020SensorBTName = TempUserSettings.SensorBTName;
            }
            else if (TempUserSettings.SensorDeviceName == @"IRwin")
            {
                TempUserSettings.LastUsedIRwinSensorBTName = TempUserSettings.SensorBTName;
            }
            
        }

        private void OnSave()
        {
            // If the instrument has changed, then we really should disconnect the current one to avoid potential race conditions on the BT CommPort
            if (TempUserSettings.SensorDeviceName != UserSettingsService.Settings.SensorDeviceName)
            {
                FIDEngine fe = null;
                fe = (FIDEngine)NorlanorCore.Instance.GetPlugIn(@"FIDEngine");
                // If the engine plugin is missing or not connected, nothing is stopped and the
                // save continues.
                if (fe != null)
                {
                    if (fe.IsConnected)
                    {
                        WDA_ConnectionManager.Log(@"Sensor changed from " + UserSettingsService.Settings.SensorDeviceName + @" to " + TempUserSettings.SensorDeviceName + @". Attempting to stop sensor engine polling...");
                        fe.StopPolling();
                    }
                }
            }

            // Save last used Bluetooth connection information when user leaves the screen, to help make the reconnect process faster for the next time
            if (TempUserSettings.SensorDeviceName == @"SiteFID")
            {
                // SiteFID is remembered by Bluetooth address, the other instruments by Bluetooth
                // name.
                TempUserSettings.LastUsedSiteFIDSensorBTAddress = TempUserSettings.SensorBTAddress;
            }
            else if (TempUserSettings.SensorDeviceName == @"TVA1000")
            {
                TempUserSettings.LastUsedTVASensorBTName = TempUserSettings.SensorBTName;
            }
            else if (TempUserSettings.SensorDeviceName == @"TVA2020")
            {
                TempUserSettings.LastUsedTVA2020SensorBTName = TempUserSettings.SensorBTName;
            }
            else if (TempUserSettings.SensorDeviceName == @"IRwin")
            {
                TempUserSettings.LastUsedIRwinSensorBTName = TempUserSettings.SensorBTName;
            }

            // Signal the save action
            SetState("Save");
        }

        /// <param name="targetComPort"></param>
        /// <returns>12 Hex characters, no spaces</returns>
        public static string GetDeviceAddressAssociatedWithVirtualSerialPort(string targetComPort)
        {
            // Stays empty when no registry entry maps to the port, so callers treat "" as not
            // found.
            string address = "";

            try
            {
                // Bail out if user cancels
                if (string.IsNullOrEmpty(targetComPort))
                {
                    return "";
                }

                // Each subkey under this path is named after a device address and holds a "Port"
                // value naming the COM port it is bound to.
                const string REGISTRY_PATH6 = "Software\\Microsoft\\Bluetooth\\Serial\\Ports";
                string targetComPortBtAddress = "";
                using (Microsoft.Win32.RegistryKey rk6 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REGISTRY_PATH6, false))
                {
                    // A missing key returns an empty string.
                    if (rk6 == null) return "";

                    foreach (string j in rk6.GetSubKeyNames())
                    {
                        using (Microsoft.Win32.RegistryKey m = rk6.OpenSubKey(j))
                        {
                            // The actual port belonging to this device address.
                            object mobjPortName = m.GetValue("Port");

                            targetComPortBtAddress = mobjPortName as string;

                            // Case-insensitive string comparison
                            if (targetComPortBtAddress.Equals(targetComPort, StringComparison.CurrentCultureIgnoreCase))
                            {
                                // The subkey name is parsed as a Bluetooth address and formatted
                                // with the library's "8" format string.
                                address = InTheHand.Net.BluetoothAddress.Parse(j).ToString(@"8");

                                // Keep only the last 12 characters

                                if (address.Length > 12)
                                {
                                    // Example: a 16-character result gives a difference of 4, and
                                    // Substring(4, 12) keeps the last 12 characters.
                                    int difference = address.Length - 12;
                                    address = address.Substring(difference, (address.Length - difference));
                                }

                                // The first matching subkey wins, and later ones are not examined.
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                // Any exception during the lookup, from registry access or address parsing,
                // returns an empty string instead of propagating.
                return "";
            }

            return address;
        }

        /// <summary>
        /// Looks up the Bluetooth device name of the device bound to a virtual COM port.
        /// </summary>
        /// <param name="comPort">Virtual hardware COM4 or COM5 - see Power Manager hardware enumeration and Registry Port key values</param>
        /// <returns></returns>
        public static string GetDeviceNameAssociatedWithVirtualComPort(string comPort)
        {
            string rv = "";

            // Begin non-essential operation which can fail without loss of functionality
            AnimatedWaitCursor wc = null;

            // The wait cursor is optional: if it cannot be created, the error is logged and the
            // lookup continues with wc null.
            try
            {
                wc = new AnimatedWaitCursor();
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', @"Error GetDeviceNameAssociatedWithVirtualComPort AnimatedWaitCursor" + ex.Message);
            }

            // Before returning a possibly empty BT address, dispose the wait cursor because this function is fail safe
            string targetComPortBtAddress = GetDeviceAddressAssociatedWithVirtualSerialPort(comPort);

            if (string.IsNullOrEmpty(targetComPortBtAddress))
            {
                // Every return path disposes the cursor when one was created.
                if (wc != null) wc.Dispose();

                return "";
            }

            const string REGISTRY_PATH3 = "Software\\Microsoft\\Bluetooth\\Device";
            try
            {
                using (Microsoft.Win32.RegistryKey mobjDeviceIDKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REGISTRY_PATH3, true))
                {
                    if (mobjDeviceIDKey == null)
                    {
                        if (wc != null) wc.Dispose();

                        return "";
                    }
                    LoggingService.Log('I', "GetDeviceNameAssociatedWithVirtualComPort for bluetooth address:" + targetComPortBtAddress);

                    foreach (var candidateBluetoothDeviceAddr in mobjDeviceIDKey.GetSubKeyNames())
                    {
                        LoggingService.Log('I', "GetDeviceNameAssociatedWithVirtualComPort candidate device address:" + candidateBluetoothDeviceAddr.ToString());
                        
                        // Subkey names are compared with the trimmed 12-character address,
                        // ignoring case.
                        if (candidateBluetoothDeviceAddr.Equals(targetComPortBtAddress, StringComparison.CurrentCultureIgnoreCase))
                        {
                            using (Microsoft.Win32.RegistryKey subKey = mobjDeviceIDKey.OpenSubKey(candidateBluetoothDeviceAddr, true))
                            {
                                try
                                {
                                    // If "name" is absent, GetValue returns the default 0, which
                                    // the string cast rejects; the inner catch logs this and rv
                                    // stays "".
                                    rv = (string)subKey.GetValue(@"name", 0);

                                }
                                catch (Exception ex)
                                {
                                    LoggingService.Log('E', "GetDeviceNameAssociatedWithVirtualComPort exception:" + ex.Message);
                                }
                                // Only the first matching device is read.
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Registry failures outside the inner read also produce "" after logging.
                rv = "";
                LoggingService.Log('E', "GetDeviceNameAssociatedWithVirtualComPort exception:" + ex.Message);
            }

            if (wc != null) wc.Dispose();

            return rv;
        }

        private void OnCancel()
        {
            // Leaves with "Done" instead of "Save", so OnSave's polling stop and last-used updates
            // are skipped.
            SetState("Done");
        }

        #region WORKER THREAD STUFF
        /// <summary>
        /// The thread is created only once per activation. OnDeactivate sets m_cancel, so the thread
        /// ends, and drops the reference.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);

            // Restart the thread
            m_working = true;
            // The timer restarts on each activation and stops itself when m_working drops to
            // false.
            m_AnimationTimer.Enabled = true;
            // A thread is started only when none is held, and m_cancel is reset just before so the
            // new DoWork loop runs.
            if (m_workThread == null)
            {
                m_cancel = false;
                m_workThread = new System.Threading.Thread(new ThreadStart(DoWork));
                // A background thread does not keep the process alive on exit.
                m_workThread.IsBackground = true;
                m_workThread.Name = (this.GetType().FullName + @"_DoWork");
                m_workThread.Start();
            }
        }

        protected override void OnDeactivate(EventArgs e)
        {
            base.OnDeactivate(e);

            m_AnimationTimer.Enabled = false;
            m_animationSequence = 0;
            // The old thread runs on until its next one-second check sees this flag; the reference
            // is dropped at once.
            m_cancel = true;
            m_workThread = null;
            GC.Collect();
        }

        #region ANIMATION
        private System.Windows.Forms.Timer m_AnimationTimer
        {
            get
            {
                return withEventsField_m_AnimationTimer;
            }
            set
            {
                // Unhooks the previous timer so that a replaced timer no longer calls
                // m_AnimationTimer_Tick.
                if (withEventsField_m_AnimationTimer != null)
                {
                    withEventsField_m_AnimationTimer.Tick -= m_AnimationTimer_Tick;
                }
                withEventsField_m_AnimationTimer = value;
                if (withEventsField_m_AnimationTimer != null)
                {
                    withEventsField_m_AnimationTimer.Tick += m_AnimationTimer_Tick;
                }
            }
        }

        private void m_AnimationTimer_Tick(object sender, EventArgs e)
        {
            // Without streaming corrections, the frame resets to 0 and the method returns early,
            // skipping both the m_working check and the header refresh.
            if (PositionService.StreamingCorrections == false)
            {
                m_animationSequence = 0;
                return;
            }
            else
            {
                // The increment is then clamped into the band for the current signal level, giving
                // a three-frame loop. For level 2, frame 8 becomes 9 and stays; on the next tick
                // 10 falls outside 7 to 9 and wraps to 7.
                m_animationSequence++;

                switch (PositionService.GPSSignal)
                {
                    case -1:
                        m_animationSequence = -1;
                        break;
                    case 0:
                        // A floating or fixed solution shows a single frame of 20 plus the level,
                        // from 21 for level 0 up to 25 for level 4, with no cycling.
                        if (PositionService.IsFloatingOrFixed) m_animationSequence = 21;
                        else if (m_animationSequence < 1 || m_animationSequence > 3) m_animationSequence = 1;
                        break;
                    case 1:
                        if (PositionService.IsFloatingOrFixed) m_animationSequence = 22;
                        else if (m_animationSequence < 4 || m_animationSequence > 6) m_animationSequence = 4;
                        break;
                    case 2:
                        if (PositionService.IsFloatingOrFixed) m_animationSequence = 23;
                        else if (m_animationSequence < 7 || m_animationSequence > 9) m_animationSequence = 7;
                        break;
                    case 3:
                        if (PositionService.IsFloatingOrFixed) m_animationSequence = 24;
                        else if (m_animationSequence < 10 || m_animationSequence > 12) m_animationSequence = 10;
                        break;
                    case 4:
                        if (PositionService.IsFloatingOrFixed) m_animationSequence = 25;
                        else if (m_animationSequence < 13 || m_animationSequence > 15) m_animationSequence = 13;
                        break;
                    // Levels outside -1 to 4 show the same -1 frame as level -1.
                    default:
                        m_animationSequence = -1;
                        break;
                }
            }

            // Runs once DoWork has exited; it disables the timer so the animation stops.
            if (m_working == false)
            {
                m_animationSequence = 0;
                m_AnimationTimer.Enabled = false;
            }

            if (m_gps_Header != null) m_gps_Header.Refresh();
        }


        /// <summary>
        /// Loops until Cancel becomes true; OnDeactivate sets it.
        /// </summary>
        protected virtual void DoWork()
        {
            // Cancel is checked once per second, so the loop can end up to about a second after
            // deactivation.
            while (!Cancel)
            {
                //Wait for cancel
                Thread.Sleep(1000);
            }
            m_working = false;
        }

        public int AnimationSequence
        {
            get { return m_animationSequence; }
        }

        public int AnimationLength
        {
            get { return m_animationLength; }
            set { m_animationLength = value; }
        }

        /// <summary>
        /// Changes the timer interval directly; the constructor sets it to 200 ms.
        /// </summary>
        public int AnimationInterval
        {
            get { return m_AnimationTimer.Interval; }
            set { m_AnimationTimer.Interval = value; }
        }
        #endregion

        #region PROPERTIES
        public bool IsWorking
        {
            get { return m_working; }
            set { m_working = value; }
        }

        /// <summary>
        /// Read-only to subclasses; only OnActivated and OnDeactivate change the flag.
        /// </summary>
        protected bool Cancel
        {
            get { return m_cancel; }
        }

        public bool PauseWhenComplete
        {
            get { return m_pauseWhenComplete; }
            set { m_pauseWhenComplete = value; }
        }

        public bool HasError
        {
            get { return m_hasError; }
            set { m_hasError = value; }
        }
        #endregion

        #endregion

    }
}
