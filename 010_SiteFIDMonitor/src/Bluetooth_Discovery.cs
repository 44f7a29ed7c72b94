/*
 * Shows a pop-up that searches for nearby Bluetooth devices on a background thread, filters them
 * by name and lists the matches. Once InitializeData has found the panels, OnShowForm starts a
 * one-shot timer. Its tick calls DiscoverDevices, which starts the discovery thread and a
 * wait-animation timer. The thread stores its result in m_btDevices and then clears
 * m_RunningDeviceDiscoveryThread. The wait timer polls that flag on the UI thread, so
 * PostDeviceDiscovery fills the list there. A second timer, paired with a polling work thread,
 * turns GPS state from PositionService into a header frame number exposed as AnimationSequence.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;
using Norlanor;
using Norlanor.Forms;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Plays two independent roles: the Bluetooth search, and a header busy animation driven by
    /// m_AnimationTimer and the DoWork loop.
    /// </summary>
    public class Bluetooth_Discovery : NorlanorPopUp, IExtendedAttributeSupporter
    {
        #region [ Variables ]

        // Display scale factor.
        protected internal static int s_scaleFactor = 2;

        // Panels
        UIPanel m_actionBar;
        /// <summary>
        /// Stays hidden until PostDeviceDiscovery has at least one device to show.
        /// </summary>
        UIList m_gridDevices;
        UIPanel m_dpBody;
        UIPanel m_dpHeader;
        /// <summary>
        /// Built in code rather than read from the blueprint; it paints the Bluetooth icon and the
        /// growing ring.
        /// </summary>
        Panel m_panAnimation;

        // Timers
        System.Windows.Forms.Timer m_tmrDiscover;
        /// <summary>
        /// Ticks every 200 ms while discovery runs, advancing the ring and checking whether the
        /// thread has finished.
        /// </summary>
        System.Windows.Forms.Timer m_tmrWaitAnimation;

        // BT Device Data Members
        BTDeviceCollection m_btDevices;

        // Display
        string m_currentMessage;

        /// <summary>
        /// Written by the UI thread; nulled on cancel and when the wait timer sees discovery
        /// finish.
        /// </summary>
        Thread m_DiscoveryThread;
        /// <summary>
        /// Shared between threads: set true on the UI thread before the discovery thread starts,
        /// and set false by that thread once m_btDevices holds its result.
        /// </summary>
        bool m_RunningDeviceDiscoveryThread = false;
        /// <summary>
        /// Ring frame, cycling 0 to 3: 0 draws no ring, and 1 to 3 draw rings of increasing size.
        /// </summary>
        int m_currentElipse;
        UserSettings m_TempUserSettings;

        // Work thread
        Thread m_workThread;

        #endregion

        #region [ Properties ]

        /// <summary>
        /// Text built by SetCurrentMessage; the form exposes it here after refreshing m_dpBody.
        /// </summary>
        public string CurrentMessage
        {
            get { return this.m_currentMessage; }
        }

        public UIList Grid_Devices
        {
            get { return this.m_gridDevices; }
        }

        /// <summary>
        /// When non-null, DISCOVER_DEVICES takes the sensor name and name filter from here instead
        /// of UserSettingsService.Settings.
        /// </summary>
        public UserSettings TempUserSettings
        {
            get { return m_TempUserSettings; }
            set { m_TempUserSettings = value; }
        }

        #endregion

        #region[ Constructor ]

        /// <summary>
        /// Assigning through the m_AnimationTimer property also hooks its Tick handler, so the
        /// header animation is wired once the instance is built.
        /// </summary>
        public Bluetooth_Discovery(string BlueprintFilePath) : base(BlueprintFilePath)
        {
            // Initialize the animation timer.
            this.m_AnimationTimer = new System.Windows.Forms.Timer();
            // At 200 ms per tick, a three-frame band repeats about every 0.6 seconds.
            this.m_AnimationTimer.Interval = 200;

            // The animation has three states
            this.m_animationLength = 3;
        }

        #endregion

        #region[ Disposal ]

        /// <summary>
        /// Detaches the handlers added in InitializeData and InitializeControls, then disposes the
        /// two discovery timers and empties the device collection; any exception is logged rather
        /// than thrown.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    // Controls
                    if (this.m_panAnimation != null)
                    {
                        this.m_panAnimation.Paint -= new System.Windows.Forms.PaintEventHandler(this.m_panAnimation_Paint);
                    }

                    // Timer events
                    if (this.m_tmrDiscover != null)
                    {
                        this.m_tmrDiscover.Tick -= new EventHandler(m_tmrDiscover_Tick);
                    }
                    if (this.m_tmrWaitAnimation != null)
                    {
                        this.m_tmrWaitAnimation.Tick -= new EventHandler(m_tmrWaitAnimation_Tick);
                    }

                    // UIList events
                    if (this.m_gridDevices != null)
                    {
                        this.m_gridDevices.SelectedDataSourceIndexChanged -= new UIList.SelectedDataSourceIndexChangedEventHandler(m_gridDevices_SelectedDataSourceIndexChanged);
                    }

                    // Dispose of the timers
                    if (this.m_tmrDiscover != null)
                    {
                        this.m_tmrDiscover.Dispose();
                        this.m_tmrDiscover = null;
                    }
                    if (this.m_tmrWaitAnimation != null)
                    {
                        this.m_tmrWaitAnimation.Dispose();
                        this.m_tmrWaitAnimation = null;
                    }

                    if (this.m_btDevices != null)
                    {
                        this.m_btDevices.Clear();
                        this.m_btDevices = null;
                    }

                    this.m_DiscoveryThread = null;

                }
            }
            catch (System.Exception ex)
            {
                LogManager.Log(LogLevel.ERROR, "bt discovery", "Error in " + this.GetType().FullName + ".Dispose(). Exception: " + ex.Message);
            }
            finally
            {
                // In finally, so the base form is disposed even if the cleanup above throws.
                base.Dispose(disposing);
            }
        }

        #endregion

        #region[ NorlanorPopUp Implementation ]

        /// <summary>
        /// Looks up the blueprint panels by name; any of them may be missing, so each is
        /// null-checked before use here.
        /// </summary>
        protected override void InitializeData()
        {
            base.InitializeData();

            // Get a reference to our display panels
            this.m_actionBar = (UIPanel)this.GetExtendedAttribute("dp_ActionBar");
            if (this.m_actionBar != null)
            {
                this.m_actionBar.FieldClicked += new UIPanel.FieldClickedEventHandler(this.dp_ActionBar_FieldClicked);
            }

            this.m_dpBody = (UIPanel)this.GetExtendedAttribute("dp_Body");
            this.m_dpHeader = (UIPanel)this.GetExtendedAttribute("dp_Header");

            this.m_gridDevices = (UIList)this.GetExtendedAttribute("grid_Devices");
            if (this.m_gridDevices != null)
            {
                this.m_gridDevices.Visible = false;
                this.m_gridDevices.SelectedDataSourceIndexChanged += new UIList.SelectedDataSourceIndexChangedEventHandler(this.m_gridDevices_SelectedDataSourceIndexChanged);
            }

            // OnShowForm uses m_panAnimation and m_tmrDiscover without null checks, so
            // InitializeControls must already have created them.
            OnShowForm();
        }

        /// <summary>
        /// Creates the animation panel and both discovery timers; neither timer is enabled here.
        /// </summary>
        protected override void InitializeControls()
        {
            base.InitializeControls();

            // Initialize the animation control.
            this.m_panAnimation = new Panel();
            this.m_panAnimation.Parent = this;
            this.m_panAnimation.Visible = false;
            this.m_panAnimation.Paint += new System.Windows.Forms.PaintEventHandler(this.m_panAnimation_Paint);

            // Init the timers
            this.m_tmrDiscover = new System.Windows.Forms.Timer();
            // Discovery starts about one second after OnShowForm, and only once, because the tick
            // disables this timer.
            this.m_tmrDiscover.Interval = 1000;
            this.m_tmrDiscover.Tick += new EventHandler(m_tmrDiscover_Tick);

            // The Wait Animation timer
            this.m_tmrWaitAnimation = new System.Windows.Forms.Timer();
            // Same 200 ms period as the header timer, but it drives the ring animation in the body
            // panel.
            this.m_tmrWaitAnimation.Interval = 200;
            this.m_tmrWaitAnimation.Tick += new EventHandler(m_tmrWaitAnimation_Tick);            
        }

        /// <summary>
        /// Detaches the device list from the list control.
        /// </summary>
        protected override void ClearData()
        {
            base.ClearData();

            if (this.m_gridDevices != null)
            {
                this.m_gridDevices.DataSource = null;
            }
        }

        #endregion

        #region[ Display Implementation ]

        /// <summary>
        /// Resets the screen to its searching state: the message is set, the body and animation
        /// panel are shown and the list is hidden, then the one-shot discovery timer is armed.
        /// </summary>
        public void OnShowForm()
        {
            if (this.m_dpBody != null)
            {
                this.SetCurrentMessage("MSG.BTDiscovering", "MSG.PleaseWait");

                this.m_dpBody.Visible = true;
                // With s_scaleFactor at 2, the panel is 400 by 140 pixels, placed 40 pixels from
                // the left at the top of the body panel.
                this.m_panAnimation.Bounds = new Rectangle(40, this.m_dpBody.Top, 400, 70 * Bluetooth_Discovery.s_scaleFactor);
                this.m_panAnimation.BackColor = this.m_dpBody.BackColor;
                this.m_panAnimation.Visible = true;
                this.m_panAnimation.BringToFront();
            }

            if (this.m_gridDevices != null)
            {
                this.m_gridDevices.Visible = false;
            }

            this.m_tmrDiscover.Enabled = true;
        }

        #endregion

        #region[ Events ] 

        /// <summary>
        /// Field names are compared in lower case, so the blueprint's casing of btn_cancel does not
        /// matter.
        /// </summary>
        private void dp_ActionBar_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            switch (e.Field.Name.ToLower())
            {

                // Cancel
                case "btn_cancel":
                    // Stopping the wait timer also means PostDeviceDiscovery is not reached from
                    // this path, so the list is not filled after a cancel.
                    this.m_tmrWaitAnimation.Enabled = false;
                    if (this.m_RunningDeviceDiscoveryThread && (this.m_DiscoveryThread != null))
                    {
                        // Abort only applies while the flag says discovery is still running; once
                        // the thread has finished there is nothing to stop.
                        this.m_DiscoveryThread.Abort();
                        this.m_DiscoveryThread = null;
                    }
                    break;

            }
        }

        /// <summary>
        /// Repaints on each Refresh from the wait timer: the icon always, plus one ring chosen by
        /// m_currentElipse while that timer is enabled.
        /// </summary>
        private void m_panAnimation_Paint(object sender, PaintEventArgs e)
        {
            Rectangle drawRect = new Rectangle();
            Rectangle drawRect1 = new Rectangle();
            Rectangle drawRect2 = new Rectangle();

            Pen ellipsePen = new Pen(Color.DodgerBlue);

            SolidBrush backBrush = new SolidBrush(this.m_panAnimation.BackColor);
            SolidBrush fillBrush = new SolidBrush(Color.DodgerBlue);

            ellipsePen.Width = (float)(5 * Bluetooth_Discovery.s_scaleFactor);
            int width = 0;
            int height = 0;

            width = this.m_panAnimation.Width;
            height = this.m_panAnimation.Height;
            // Three squares centred on the panel. On a 400 by 140 panel at scale 2, the icon
            // square is 80 pixels wide at (160, 30), and the ring squares are 100 and 120 pixels
            // wide.
            drawRect = new Rectangle((width / 2) - (20 * Bluetooth_Discovery.s_scaleFactor), (height / 2) - (20 * Bluetooth_Discovery.s_scaleFactor), 40 * Bluetooth_Discovery.s_scaleFactor, 40 * Bluetooth_Discovery.s_scaleFactor);
            drawRect1 = new Rectangle((width / 2) - (25 * Bluetooth_Discovery.s_scaleFactor), (height / 2) - (25 * Bluetooth_Discovery.s_scaleFactor), 50 * Bluetooth_Discovery.s_scaleFactor, 50 * Bluetooth_Discovery.s_scaleFactor);
            drawRect2 = new Rectangle((width / 2) - (30 * Bluetooth_Discovery.s_scaleFactor), (height / 2) - (30 * Bluetooth_Discovery.s_scaleFactor), 60 * Bluetooth_Discovery.s_scaleFactor, 60 * Bluetooth_Discovery.s_scaleFactor);

            // Paint the bluetooth icon
            NorlanorDraw.DrawImageAligned(ThemeManager.CurrentTheme.GetImage("bluetooth"), Alignment.MidCenter, drawRect, e.Graphics, ThemeManager.CurrentTheme.GetColor("transparent"));

            // After the wait timer stops, only the icon is drawn, so the last ring disappears on
            // the next repaint.
            if (this.m_tmrWaitAnimation.Enabled)
            {
                switch (this.m_currentElipse)
                {
                    case 1:
                        e.Graphics.DrawEllipse(ellipsePen, drawRect);
                        break;
                    case 2:
                        e.Graphics.DrawEllipse(ellipsePen, drawRect1);
                        break;
                    case 3:
                        e.Graphics.DrawEllipse(ellipsePen, drawRect2);
                        break;
                }
            }
        }
 
        /// <summary>
        /// Disables itself first, so this tick handler starts one discovery per OnShowForm call.
        /// </summary>
        void m_tmrDiscover_Tick(object sender, System.EventArgs e)
        {
            this.m_tmrDiscover.Enabled = false;
            this.DiscoverDevices();
        }

        /// <summary>
        /// Runs on the UI thread, so the result is handed over to controls here and never from the
        /// discovery thread.
        /// </summary>
        void m_tmrWaitAnimation_Tick(object sender, System.EventArgs e)
        {
            if (this.m_RunningDeviceDiscoveryThread)
            {
                // Frames run 1, 2, 3, 0, 1 and so on; frame 0 shows no ring, which gives a short
                // pause between sweeps.
                this.m_currentElipse = this.m_currentElipse + 1;
                if (this.m_currentElipse > 3)
                    this.m_currentElipse = 0;
                this.m_panAnimation.Refresh();
            }
            else
            {
                // Seeing the flag false means RunDeviceDiscoveryThread has already stored
                // m_btDevices, so it can be read now.
                this.m_tmrWaitAnimation.Enabled = false;
                this.m_DiscoveryThread = null;
                PostDeviceDiscovery();
            }
        }

        #endregion	

        #region[ Bluetooth Devices ] 

        /// <summary>
        /// Runs on the UI thread from the discovery timer tick; starts the worker and the wait
        /// timer that later collects its result.
        /// </summary>
        private void DiscoverDevices()
        {
            // Display the startup message and begin the discovery thread.
            this.SetCurrentMessage("MSG.BTDiscovering", "MSG.PleaseWait");

            // Clears any earlier result, so PostDeviceDiscovery only sees the outcome of this run.
            this.m_btDevices = null;

            ThreadStart starter = null;

            starter = new ThreadStart(RunDeviceDiscoveryThread);
            this.m_DiscoveryThread = new Thread(starter);
            // Set before Start, so the first wait tick cannot mistake a thread that has not yet
            // begun for a finished one.
            this.m_RunningDeviceDiscoveryThread = true;
            this.m_DiscoveryThread.Start();

            this.m_currentElipse = 0;
            this.m_tmrWaitAnimation.Enabled = true;

            this.m_dpBody.Refresh();
        }


        /// <summary>
        /// Thread body; any exception, including an invalid name-filter pattern, leaves m_btDevices
        /// null, which PostDeviceDiscovery reports as a failed discovery.
        /// </summary>
        private void RunDeviceDiscoveryThread()
        {            
            try
            {
                this.m_btDevices = DISCOVER_DEVICES();
            }
            catch (System.Exception ex)
            {
                this.m_btDevices = null;
                LogManager.Log(LogLevel.ERROR, "bt discovery", "Error in " + this.GetType().FullName + ".RunDeviceDiscoveryThread(). Exception: " + ex.Message);
            }

            // Cleared only after m_btDevices is assigned, which is the order the wait timer relies
            // on.
            this.m_RunningDeviceDiscoveryThread = false;
        }

        /// <summary>
        /// Returns null when the platform reports no Bluetooth radio support. Otherwise it returns
        /// a possibly empty collection of devices whose names pass the configured filter.
        /// </summary>
        private BTDeviceCollection DISCOVER_DEVICES()
        {
            // An OFF radio is switched to connectable before searching.
            if (SystemService.BluetoothRadioState == SystemService.BTRadioStateEnum.OFF)
            {
                SystemService.BluetoothRadioState = SystemService.BTRadioStateEnum.CONNECTABLE;
            }
            
            if (BluetoothRadio.IsSupported)
            {
                BluetoothDeviceInfo[] foundDevices = null;
                BluetoothClient btClient = null;
                BTDevice tempDevice = null;
                BTDeviceCollection bd = new BTDeviceCollection();
                int inx = 0;

                btClient = new BluetoothClient();

                // Inquiry length of 10 seconds
                btClient.InquiryLength = new System.TimeSpan(0,0,10);

                bool siteFID = true;
                string deviceSensorFilter = "";

                // Defaults to SiteFID with no filter, but both values are always overwritten from
                // one of the two settings sources.
                if (this.TempUserSettings != null)
                {
                    siteFID = this.TempUserSettings.SensorDeviceName == "SiteFID";
                    deviceSensorFilter = this.TempUserSettings.SensorBTNameFilter;
                }
                else
                {
                    siteFID = UserSettingsService.Settings.SensorDeviceName == "SiteFID";
                    deviceSensorFilter = UserSettingsService.Settings.SensorBTNameFilter;
                }

                if (siteFID)
                {
                    // The flags are authenticated, remembered and unknown, and at most 24 devices
                    // are returned. For a SiteFID sensor, only devices found in range are
                    // returned, not paired or remembered ones.
                    foundDevices = btClient.DiscoverDevices(24, false, false, true);
                }
                else
                {
                    // For other sensors, authenticated and remembered devices are returned as well
                    // as those found in range.
                    foundDevices = btClient.DiscoverDevices(24, true, true, true);
                }

                btClient.Close();
                btClient.Dispose();

                // Walks every found device, keeping those that pass the filter.
                for (inx = 0; inx <= foundDevices.Length - 1; inx++)
                {
                    bool deviceOK = true;
                    string deviceName = foundDevices[inx].DeviceName;                    

                    // The literal "Numbers Only" is a special mode rather than a pattern; for
                    // example, "12345" passes and "SF123" does not.
                    if (deviceSensorFilter == "Numbers Only")
                    {
                        deviceOK = this.IsDigitsOnly(deviceName);
                    }
                    else if (deviceSensorFilter != "")
                    {
                        // Otherwise the filter is a case-insensitive regular expression matched
                        // anywhere in the name; for example, filter "sf" accepts "SiteFID-12". An
                        // empty filter accepts every device.
                        System.Text.RegularExpressions.Regex regEx = new System.Text.RegularExpressions.Regex(deviceSensorFilter, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                        System.Text.RegularExpressions.Match match = regEx.Match(deviceName);
                        deviceOK = match.Success;
                    }

                    if (deviceOK)
                    {
                        tempDevice = new BTDevice();
                        tempDevice.DeviceName = foundDevices[inx].DeviceName;
                        string btAddr = foundDevices[inx].DeviceAddress.ToString();

                        tempDevice.BluetoothAddress = btAddr;
                        bd.Add(tempDevice);
                    }
                }

                return bd;
            }

            return null;
        }

        /// <summary>
        /// True only if every character is an ASCII digit from 0 to 9. An empty string also returns
        /// true, because the loop never runs.
        /// </summary>
        private bool IsDigitsOnly(string str)
        {
            foreach (char c in str)
            {
                if (c < '0' || c > '9')
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Chooses one of three outcomes: discovery failed (null), no devices found (empty), or
        /// devices found. Only the last swaps the message and animation panel for the list.
        /// </summary>
        private void PostDeviceDiscovery()
        {
            if (this.m_btDevices != null)
            {
                this.m_gridDevices.DataSource = this.m_btDevices;
                if (this.m_gridDevices.DataSource.Count > 0)
                {
                    this.m_gridDevices.Visible = true;
                    this.m_dpBody.Visible = false;
                    this.m_panAnimation.Visible = false;
                    // Puts focus on the first data row so a device can be picked at once.
                    this.m_gridDevices.Focus(AreaType.DataRow, 0);
                }
                else
                {
                    this.SetCurrentMessage("MSG.NoBTDevicesFound");
                }
            }
            else
            {
                this.SetCurrentMessage("MSG.CouldNotRunBTDiscovery");
            }

            this.m_panAnimation.Refresh();
            this.m_actionBar.Refresh();
        }

        #endregion	
        
        #region[ Busy Behavior ] 

        /// <summary>
        /// Each activation restarts the header animation. The work thread is created only once,
        /// because m_workThread is never reset.
        /// </summary>
        protected override void OnActivated(System.EventArgs e)
        {
            base.OnActivated(e);
            this.m_working = true;
            this.m_AnimationTimer.Enabled = true;

            if (this.m_workThread == null)
            {
                this.m_workThread = new System.Threading.Thread(new ThreadStart(this.DoWork));
                this.m_workThread.IsBackground = true;
                this.m_workThread.Name = this.GetType().FullName + "_DoWork";
                this.m_workThread.Start();
            }
        }

        /// <summary>
        /// Stops the header animation and resets the frame to 0; the work thread keeps running.
        /// </summary>
        protected override void OnDeactivate(System.EventArgs e)
        {
            base.OnDeactivate(e);
            this.m_AnimationTimer.Enabled = false;
            this.m_animationSequence = 0;
        }


        #region AnimationTimer

        /// <summary>
        /// Setter moves the Tick handler from the old timer to the new one, so replacing the timer
        /// never leaves a handler on both.
        /// </summary>
        System.Windows.Forms.Timer m_AnimationTimer
        {
            get
            {
                return this.withEventsField_m_AnimationTimer;
            }
            set
            {
                if (this.withEventsField_m_AnimationTimer != null)
                {
                    this.withEventsField_m_AnimationTimer.Tick -= new EventHandler(m_AnimationTimer_Tick);
                }
                this.withEventsField_m_AnimationTimer = value;
                if (this.withEventsField_m_AnimationTimer != null)
                {
                    this.withEventsField_m_AnimationTimer.Tick += new EventHandler(m_AnimationTimer_Tick);
                }
            }
        }
        System.Windows.Forms.Timer withEventsField_m_AnimationTimer;

        /// <summary>
        /// Works out the header frame from the GPS state. 0 means idle, -1 covers a signal value of
        /// -1 or any unhandled value, 1 to 15 are five three-frame bands for signal levels 0 to 4,
        /// and 21 to 25 are single frames for a floating or fixed solution at those levels.
        /// </summary>
        private void m_AnimationTimer_Tick(object sender, System.EventArgs e)
        {
            // Without streaming corrections the frame stays 0 and the rest of the tick is skipped,
            // including the m_working check.
            if (!PositionService.StreamingCorrections)
            {
                this.m_animationSequence = 0;
                return;
            }

            // The increment comes before the range check, so a band cycles. For example, at signal
            // 2, frame 8 becomes 9, and the next tick gives 10, which is outside 7 to 9 and is
            // reset to 7.
            this.m_animationSequence = this.m_animationSequence + 1;

            switch (PositionService.GPSSignal)
            {
                case -1:
                    this.m_animationSequence = -1;
                    break;
                case 0:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        this.m_animationSequence = 21;
                    }
                    else if (this.m_animationSequence < 1 || this.m_animationSequence > 3)
                    {
                        this.m_animationSequence = 1;
                    }
                    break;
                case 1:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        this.m_animationSequence = 22;
                    }
                    else if (this.m_animationSequence < 4 || this.m_animationSequence > 6)
                    {
                        this.m_animationSequence = 4;
                    }
                    break;
                case 2:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        this.m_animationSequence = 23;
                    }
                    else if (this.m_animationSequence < 7 || this.m_animationSequence > 9)
                    {
                        this.m_animationSequence = 7;
                    }
                    break;
                case 3:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        this.m_animationSequence = 24;
                    }
                    else if (this.m_animationSequence < 10 || this.m_animationSequence > 12)
                    {
                        this.m_animationSequence = 10;
                    }
                    break;
                case 4:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        this.m_animationSequence = 25;
                    }
                    else if (this.m_animationSequence < 13 || this.m_animationSequence > 15)
                    {
                        this.m_animationSequence = 13;
                    }
                    break;
                default:
                    this.m_animationSequence = -1;
                    break;
            }

            // After DoWork ends and clears m_working, the next tick resets the frame and stops the
            // timer.
            if (!this.m_working)
            {
                this.m_animationSequence = 0;
                this.m_AnimationTimer.Enabled = false;
            }

            if (this.m_dpHeader != null)
            {
                this.m_dpHeader.Refresh();
            }
        }
        #endregion

        #region Work Behavior

        //This method provides a threaded work loop
        //IMPORTANT:  Controls should not be updated in this thread
        protected virtual void DoWork()
        {
            // Polls Cancel once a second; nothing in this loop touches controls.
            while (!this.Cancel)
            {
                Thread.Sleep(1000);
            }
            // Clearing m_working is how the loop's end reaches the animation timer.
            this.m_working = false;
        }

        //m_animationSequence stores the current graphic to display in the header
        private int m_animationSequence;

        //This property is provided for consumption by the parent container (if any)
        public int AnimationSequence
        {
            get
            {
                return this.m_animationSequence;
            }
        }

        //Animation length is the number of progress steps
        private int m_animationLength;
        /// <summary>
        /// Set to 3 in the constructor; this class only stores the value and hands it out.
        /// </summary>
        public int AnimationLength
        {
            get
            {
                return this.m_animationLength;
            }
            set
            {
                this.m_animationLength = value;
            }
        }

        /// <summary>
        /// Reads and writes the header timer's period directly; the constructor sets it to 200 ms.
        /// </summary>
        public int AnimationInterval
        {
            get
            {
                return this.m_AnimationTimer.Interval;
            }
            set
            {
                this.m_AnimationTimer.Interval = value;
            }
        }

        //IsWorking is a flag used to communicate with the work thread
        //When set to False the animation stops
        private bool m_working;
        public bool IsWorking
        {
            get { return this.m_working; }
            set { this.m_working = value; }
        }

        //m_cancel ends the work loop when set
        private bool m_cancel;
        /// <summary>
        /// Read-only here; the DoWork loop ends when this becomes true.
        /// </summary>
        protected bool Cancel
        {
            get
            {
                return this.m_cancel;
            }
        }

        private bool m_pauseWhenComplete;
        public bool PauseWhenComplete
        {
            get
            {
                return this.m_pauseWhenComplete;
            }
            set
            {
                this.m_pauseWhenComplete = value;
            }
        }

        //m_hasError is set when an error has occurred
        private bool m_hasError;

        public bool HasError
        {
            get
            {
                return this.m_hasError;
            }
            set
            {
                this.m_hasError = value;
            }
        }

        /// <summary>
        /// Resolves the key through CultureManager and repaints the body panel so the new text
        /// appears.
        /// </summary>
        private void SetCurrentMessage(string key)
        {
            this.m_currentMessage = CultureManager.GetString(key);

            if (this.m_dpBody != null)
            {
                this.m_dpBody.Refresh();
            }
        }

        private void SetCurrentMessage(string key1, string key2)
        {
            // Both strings are joined with a blank line between them, so the second key's text
            // shows as a separate paragraph.
            this.m_currentMessage = CultureManager.GetString(key1) + "\r\n\r\n" + CultureManager.GetString(key2);

            if (this.m_dpBody != null)
            {
                this.m_dpBody.Refresh();
            }
        }

        #endregion

        // This enumeration defines the possible values for text alignment.
        public enum AlignmentEnum : int
        {
            /// <summary>
            /// Each value is four times the row plus the column, so 3 and 7 are skipped: top row 0
            /// to 2, middle row 4 to 6, bottom row 8 to 10.
            /// </summary>
            ALIGN_TOP_LEFT = 0,
            ALIGN_TOP_CENTER = 1,
            ALIGN_TOP_RIGHT = 2,

            ALIGN_MID_LEFT = 4,
            ALIGN_MID_CENTER = 5,
            ALIGN_MID_RIGHT = 6,

            ALIGN_BOTTOM_LEFT = 8,
            ALIGN_BOTTOM_CENTER = 9,
            ALIGN_BOTTOM_RIGHT = 10
        }
        #endregion

        /// <summary>
        /// Any change of selected device repaints the action bar.
        /// </summary>
        private void m_gridDevices_SelectedDataSourceIndexChanged(object sender, EventArgs e)
        {
            this.m_actionBar.Refresh();
        }
    }
}
