/*
 * Connects to a gas sensor over a Bluetooth serial link and runs a background thread that reads
 * concentration values into one shared SensorReading. The device kind comes from the user
 * settings. SiteFID lines are read directly from the stream, while TVA2020, TVA1000 and IRwin
 * traffic goes through their connection managers, which are handed the same network stream.
 * StartPolling connects, then starts SensorPolling, which runs the loop for that device; each loop
 * reconnects after a stretch without data and ends when m_continuePolling is cleared, a reconnect
 * fails or a refresh fails. The connection is then torn down and m_evtPollingExited is set, so
 * StopPolling or a later StartPolling can wait for it. While InCapture is on, accepted readings
 * feed a running count, total, average and maximum.
 */
namespace SiteFID_Monitor
{
    using System;
    using System.Text;
    using System.Linq;
    using System.Globalization;

    using InTheHand.Net;
    using InTheHand.Net.Sockets;

    using System.IO;
    using System.Net.Sockets;
    using System.Threading;

    using Norlanor;
    using Brimeto.LandSurveyMobile.Common;

    /// <summary>
    /// One engine holds one Bluetooth link and at most one polling thread at a time; the UI thread
    /// and the polling thread both read and write its fields.
    /// </summary>
    public class FIDEngine : INorlanorPlugIn, IDisposable
    {
        /// <summary>
        /// The Bluetooth client, its network stream and a line reader over that stream are replaced
        /// together in Connect and released together in DisposeBluetoothConnection. All three are
        /// null until the first successful connect.
        /// </summary>
        private BluetoothClient m_btClient = null;
        private NetworkStream m_dataStream = null;
        private StreamReader m_streamReader = null;

        private string m_status = null;
        /// <summary>
        /// Time of the last sign of life from the sensor. The SiteFID and TVA1000 loops compare it
        /// with now and start reconnecting once 4 seconds have passed without an update.
        /// </summary>
        private DateTime m_lastConnectivityTime;

        private Thread m_pollingThread = null;
        /// <summary>
        /// Public flag read on each pass of the polling loops. Clearing it, as StopPolling does,
        /// lets the running loop finish its current pass and exit.
        /// </summary>
        public bool m_continuePolling = false;
        /// <summary>
        /// Handed out through LastReading, so callers see the same object the polling thread writes
        /// PPM and TimeStamp into; some of those writes lock on it.
        /// </summary>
        public SensorReading m_lastReading = new SensorReading();
        /// <summary>
        /// Keeps the last positive reading other than the flame-out code, so the value seen just
        /// before a flame-out is still available after the sensor starts reporting the code.
        /// </summary>
        private SensorReading m_preFlameOutReading = new SensorReading();
        private double m_threshold = 500;
        private string m_btAddress = null;
        private bool m_isConnected = false;

        string cantConnectMessage = "Unable to connect. Please try to reset SEM or return to SEM Setup screen.";

        /// <summary>
        /// Starts signalled so the first StartPolling does not wait. It is cleared when a polling
        /// thread starts and set again when that thread's loop exits.
        /// </summary>
        private ManualResetEvent m_evtPollingExited = new ManualResetEvent(true);

        public delegate void UpdateStatlineDelegate(string text);
        /// <summary>
        /// Bound in the constructor to updateStatlineText, whose body is empty.
        /// </summary>
        private UpdateStatlineDelegate updateStatlineDelegate;


        // The following parameters relate to tracking PPM readings when in capture mode and are not
        // otherwise used by the sensor
        private int m_captureItemCount = 0;
        /// <summary>
        /// Sum and count give the running average: after readings 100 and 200 the total is 300, the
        /// count 2 and the average 150.
        /// </summary>
        private double m_capturePPMTotal = 0;
        private double m_captureAveragePPM = 0;
        private double m_captureMaxPPM = 0;
        /// <summary>
        /// Also cleared by the polling code itself when the flame-out code arrives or a polling
        /// loop ends, so a caller that set it may find it off again.
        /// </summary>
        private bool m_inCapture = false;

        private SensorReading m_InstantAverageReading = new SensorReading();


        /// <summary>
        /// Never changed in this class, so SensorPollSiteFID accepts a numeric line only when that
        /// line was marked valid.
        /// </summary>
        private bool m_SiteFidOnly = true;

        private WDA_ConnectionManager m_WDA_ConnectionManager;
        private TVAConnectionManager m_TVA_ConnectionManager;
        private IRwinConnectionManager m_IRwin_ConnectionManager;

        // Number of consecutive good/bad WDA readings required before the reading is updated
        private const int WDA_VALIDATION_THRESHOLD = 3;
        /// <summary>
        /// Counts of consecutive WDA results. Each good parse clears the bad count, and the
        /// flame-out code clears the good count.
        /// </summary>
        private int m_WDA_badReadCount;
        private int m_WDA_goodReadCount;


        /// <summary>
        /// Carries one status string from the CWDA ClickStatusUpdate event into
        /// UpdateDisplayStatus.
        /// </summary>
        public class ClickStatusUpdateArgs : EventArgs
        {
            private string status;
            public ClickStatusUpdateArgs(string statusText)
            {
                this.status = statusText;
            }
            public string Status
            {
                get { return status; }
                set { status = value; }
            }
        }


        public FIDEngine()
        {
            // The event is static, so it holds a reference to every engine constructed, and each
            // engine receives every WDA status string.
            SiteFID_Monitor.WDA_ConnectionManager.CWDA.ClickStatusUpdate += new EventHandler<ClickStatusUpdateArgs>(StatusUpdate_ClickStatusUpdated);
            this.updateStatlineDelegate = new UpdateStatlineDelegate(updateStatlineText);
        }

        public bool InCapture
        {
            get
            {
                return this.m_inCapture;
            }
            set
            {
                // Only a change of value does anything; setting true while already capturing keeps
                // the running totals.
                if (this.m_inCapture != value)
                {
                    this.m_inCapture = value;

                    // If after the update,we're in capture mode
                    // Reset the capture variables
                    if (this.m_inCapture)
                    {
                         // Locked on the engine so the four totals are cleared as one step.
                         lock (this)
                        {
                            this.m_capturePPMTotal = 0;
                            this.m_captureItemCount = 0;
                            this.m_captureAveragePPM = 0;
                            this.m_captureMaxPPM = 0;
                        }
                    }
                }
            }
        }

        public TVAConnectionManager TVA_ConnectionManager
        {
            get
            {
                // Created on first access, so a manager exists only once some code path asks for
                // it.
                if (this.m_TVA_ConnectionManager == null) { this.m_TVA_ConnectionManager = new TVAConnectionManager();    }
                return this.m_TVA_ConnectionManager;
            }
            set { this.m_TVA_ConnectionManager = value; }
        }

        public WDA_ConnectionManager WDA_ConnectionManager
        {
            get
            {
                if (this.m_WDA_ConnectionManager == null) { this.m_WDA_ConnectionManager = new WDA_ConnectionManager(); }
                return this.m_WDA_ConnectionManager;
            }
            set { this.m_WDA_ConnectionManager = value; }
        }

        public IRwinConnectionManager IRwin_ConnectionManager
        {
            get
            {
                if (this.m_IRwin_ConnectionManager == null) { this.m_IRwin_ConnectionManager = new IRwinConnectionManager(); }
                return this.m_IRwin_ConnectionManager;
            }
            set { this.m_IRwin_ConnectionManager = value; }
        }

        public double CaptureAveragePPM
        {
            get { return this.m_captureAveragePPM; }
        }

        /// <summary>
        /// Exposes the integer item count as a double.
        /// </summary>
        public double CaptureItemCount
        { 
            get { return this.m_captureItemCount; }
        }

        public double CaptureMaxPPM
        {
            get { return this.m_captureMaxPPM; }
            set { this.m_captureMaxPPM = value; }
        }


        /// <summary>
        /// Stores the address with a colon after every pair of characters unless it already
        /// contains a colon. For example 0011223344AA becomes 00:11:22:33:44:AA, and an odd-length
        /// ABC becomes AB:C. Null or empty input leaves the previous address in place.
        /// </summary>
        public string BTAddress 
        {
            get
            {
                return this.m_btAddress;
            }
            set
            {
                // create a formatted version of the bt address but check if it's already been formatted

                if (!String.IsNullOrEmpty(value))
                {
                    if (value.Contains(":"))
                    {
                        this.m_btAddress = value;
                    }
                    else
                    {
                        try
                        {
                            StringBuilder formattedAddressBuilder = new StringBuilder();
                            int i = 0;
                            int itemCounter = 0;
                            for (i = 0; i < value.Length; i++)
                            {
                                formattedAddressBuilder.Append(value[i]);
                                itemCounter++;
                                if (itemCounter == 2)
                                {
                                    // No colon is added after the final pair, so the result never
                                    // ends with a separator.
                                    if (i != value.Length - 1)
                                    {
                                        formattedAddressBuilder.Append(":");
                                    }
                                    itemCounter = 0;
                                }
                            }
                            this.m_btAddress = formattedAddressBuilder.ToString();
                        }
                        catch (Exception ex) 
                        {
                            LoggingService.Log('E', "Encountered an error while trying to update the bluetooth address:" + ex.Message);
                        }
                    }
                }

            }
        }
 
        /// <summary>
        /// Settable from outside; Connect and the device handshakes also write it.
        /// </summary>
        public bool IsConnected { get { return this.m_isConnected; } set { this.m_isConnected = value; } }

        public SensorReading LastReading { get { return this.m_lastReading; } set { this.m_lastReading = value; } }
        public SensorReading PreFlameOutReading { get { return this.m_preFlameOutReading; } }

        public SensorReading InstantAverageReading { get { return this.m_InstantAverageReading; }}


        /// <summary>
        /// Returns false when not connected. When connected it returns true for every device kind
        /// except a SiteFID whose command write throws. TVA1000 and IRwin get no command but still
        /// report true.
        /// </summary>
        public bool SendFlameOn()
        {
            bool retVal = false;

            if (this.m_isConnected)
            {
                retVal = true;

                if (UserSettingsService.Settings.SensorDeviceName == "SiteFID")
                {
                    string fireCommand = null;
                    fireCommand = "fire on\r\n";

                    try
                    {
                        // A missing stream sends nothing yet keeps the true result.
                        if (m_dataStream != null)
                        {
                            // The command text, with its CR LF terminator, is sent as ASCII bytes.
                            byte[] data = Encoding.ASCII.GetBytes(fireCommand);
                            m_dataStream.Write(data, 0, data.Length);
                        }
                    }
                    catch (Exception)
                    {
                        retVal = false;
                    }
                }
                else if (UserSettingsService.Settings.SensorDeviceName == "TVA2020")
                {
                    TVA_ConnectionManager.SendRelightSequence();
                }
            }

            return retVal;
        }


        /// <summary>
        /// The polling code assigns these states, but no code in this class branches on them.
        /// </summary>
        private enum TVA2020ReadingState
        {
            Unknown,                    // An indicator that the tva is in an unknown operating state
            ExpectingMainMenu,          // A sttate where we are expecting the main menu after a connection
            InMainMenuReadyForRun,      // A state where we are in the main menu and able to get into run mode
            ExpectingData,              // A state where we are expecting readings from a loaded tva run state
            ReceivingDataInScreenMode,  // A state where we are already receiving readings from the TVA in screen mode
            ReceivingData              // A state where we are already receiving readings from the TVA and still need to determine the type of log mode that we selected
        }



        private TVA2020ReadingState m_currentReadingState = TVA2020ReadingState.ExpectingMainMenu;


        /// <summary>
        /// Opens a fresh Bluetooth serial link to m_btAddress, swaps it in for the old one, then
        /// runs the handshake for the device named in the settings, which sets the final value of
        /// m_isConnected. It returns false without trying when no address is set, and returns false
        /// when the link cannot be opened within about 10 seconds.
        /// </summary>
        private bool Connect(ref string errorMessage)
        {
            bool retVal = false;

            errorMessage = "";
            if (m_btAddress == null) { return retVal; }


            // Parameters to be retrieved from the InstrumentSettings
            string deviceName = UserSettingsService.Settings.SensorDeviceName;
            

            // Cleared before connecting so the wait loop below only ends early once AsyncConnect
            // reports completion.
            m_isConnected = false;

            try
            {
                BluetoothAddress parsedAddress = BluetoothAddress.Parse(this.m_btAddress);

                Guid serialGuid = new Guid();

                serialGuid = InTheHand.Net.Bluetooth.BluetoothService.SerialPort;

                BluetoothDeviceInfo pairedDeviceToConnect = new BluetoothDeviceInfo(parsedAddress);


                // Is the bluetooth radio turned off?
                if (SystemService.BluetoothRadioState == SystemService.BTRadioStateEnum.OFF)
                {
                    SiteFID_Monitor.WDA_ConnectionManager.Log("Bluetooth off. Attempting Turn on");
                    SystemService.BluetoothRadioState = SystemService.BTRadioStateEnum.CONNECTABLE;
                }


                SiteFID_Monitor.WDA_ConnectionManager.Log(string.Format("Bluetooth Radio State: {0}", SystemService.BluetoothRadioState));

                BluetoothClient newClient = null;
                try
                {
                    BluetoothEndPoint serverEndPoint = new BluetoothEndPoint(parsedAddress, serialGuid);

                    // Now we can get our bluetooth client connection to our sensor
                    newClient = new BluetoothClient();

                    SiteFID_Monitor.WDA_ConnectionManager.Log(deviceName + ": Attempting connection to BT endpoint address:" + serverEndPoint.Address);
                    // The connect runs asynchronously with the device info as its state object;
                    // AsyncConnect sets m_isConnected when it completes.
                    newClient.BeginConnect(serverEndPoint, new AsyncCallback(AsyncConnect), pairedDeviceToConnect);

                    // wait for a period of time before verifying that we connected.
                    int connectDelay = 10;
                    // The post-decrement lets the body run at most 10 times, about 10 seconds, and
                    // the loop ends sooner once m_isConnected turns true.
                    while (!m_isConnected && (connectDelay--) != 0)
                    {
                        Thread.Sleep(1000);
                    }

                    // The client's own Connected state decides success, not the flag. The thrown
                    // exception goes to the catch below, which releases the new client.
                    if (!newClient.Connected)
                    {
                        throw new Exception();
                    }
                    {
                        // The old link is closed only now, so a failed attempt leaves its stream
                        // to the reconnect loop's check for data still arriving.
                        this.DisposeBluetoothConnection();
                        // Reader and stream are rebuilt on every connect, so any lines still
                        // buffered in the old reader are dropped.
                        m_btClient = newClient;
                        m_dataStream = m_btClient.GetStream();
                        m_streamReader = new StreamReader(m_dataStream, Encoding.ASCII);
                    }

                }
                catch (Exception ex)
                {
                    m_status = "Connect Error:" + ex.Message;

                    SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: Connect Error:" + ex.Message);
                    errorMessage = this.cantConnectMessage;
                    // Only the new client is released here; the link that was already open stays
                    // in the fields.
                    if (newClient != null && newClient != m_btClient)
                        newClient.Dispose();
                    return false;
                }

                // A device name outside these four gets no handshake, and the result then rests on
                // the flag set by AsyncConnect.
                switch (deviceName)
                {
                    case "SiteFID":
                        ConnectSiteFID(deviceName, ref errorMessage);
                        break;
                    case "TVA2020":
                        ConnectTVA2020(ref errorMessage);
                        break;
                    case "TVA1000":
                        ConnectTVA1000(ref errorMessage);
                        break;
                    case "IRwin":
                        ConnectIRwin(ref errorMessage);
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any failure past the link setup, including one inside a handshake, is logged,
                // and the current flag is returned.
                m_status = "Encountered exception while trying to connect to the sensor";
                SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: " + m_status + ". Exception:" + ex.Message);
            }
            return this.m_isConnected;
        }


        /// <summary>
        /// Runs on a completion thread once the asynchronous connect finishes; Connect then checks
        /// the client's own state before using it.
        /// </summary>
        private void AsyncConnect(IAsyncResult result)
        {
            if (result.IsCompleted)
            {
                m_isConnected = true;
            }
        }

        /// <summary>
        /// Handshake for a SiteFID. It waits a second if nothing has arrived, drains whatever is
        /// buffered, and accepts the link when that data decodes to non-empty text. No data or a
        /// decode failure disconnects, and a client that is not connected also sets a localized
        /// error message.
        /// </summary>
        private void ConnectSiteFID(string deviceName, ref string errorMessage)
        {
            if (m_btClient.Connected)
            {
                SiteFID_Monitor.WDA_ConnectionManager.Log(deviceName+ ": connected successfully");

                // Connected. But no data available on the data stream. Sleep for 1 second before checking again
                if (!m_dataStream.DataAvailable)
                {
                    Thread.Sleep(1000);
                }

                // Query the client to see what data is available. If it's not something we expect we
                // should disconnect and return false
                bool dataAvailable = false;

                // Each Read reuses the same 1025-byte buffer, so only the last chunk and its count
                // survive the drain loop.
                byte[] bytesCountBuffer = new byte[1024 + 1];
                int byteCount = 0;

                // read out all of the data
                if (m_dataStream != null && m_dataStream.DataAvailable)
                {
                    do
                    {
                        byteCount = m_dataStream.Read(bytesCountBuffer, 0, bytesCountBuffer.Length);
                    }
                    while (m_dataStream.DataAvailable);

                    dataAvailable = true;
                }

                // Connected and We've received data from the readBuffer. Process it.
                if (dataAvailable)
                {
                    if (byteCount == -1)
                    {
                        this.m_lastConnectivityTime = DateTime.Now;
                        m_status = "Connected";
                        m_isConnected = true;
                    }
                    else
                    {
                        try
                        {
                            // Decoded as UTF-8 from just the bytes of the last read.
                            string rawDataReceived = Encoding.UTF8.GetString(bytesCountBuffer, 0, byteCount);
                            SiteFID_Monitor.WDA_ConnectionManager.Log("Raw data received during connect: " + rawDataReceived);

                            // Verify that we're connected to a sitefid and we receive some sort of
                            // data in the sitefid format
                            if (rawDataReceived.ToLower().Contains("sf") ||
                                !String.IsNullOrEmpty(rawDataReceived))
                            {
                                // This branch is taken for any non-empty text, with or without the
                                // sf marker.
                                this.m_lastConnectivityTime = DateTime.Now;
                                m_status = "Connected";
                                m_isConnected = true;
                            }
                            else
                            {
                                m_isConnected = false;
                                m_status = "Connected to the sensor but the received data was in an unexpected format. Raw data received: " + rawDataReceived;
                                SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: " + m_status);

                                // Retrieve error...
                                errorMessage = CultureManager.GetString("MSG.SensorUnexpectedFormat");
                                // Disconnect also releases the Bluetooth link that Connect has
                                // just opened.
                                Disconnect();
                            }

                        }
                        catch (Exception ex)
                        {
                            m_isConnected = false;
                            m_status = "No Data on Connect";

                            SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: " + m_status);
                            Disconnect();
                        }
                    }

                }
                else
                {
                    /* Unable to connect. Unexpected format*/
                    m_status = "No Data on Connect";

                    SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: " + m_status);
                    Disconnect();
                }


            }
            else
            {
                // Reached when the client reports not connected even though Connect opened it.
                m_status = "Not Connected";
                
                SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: " + m_status);

                // retriever error 
                errorMessage = CultureManager.GetString("MSG.SensorBluetoothConnectionFail");

                Disconnect();
            }
        }

        /// <summary>
        /// Skips the handshake while the last reading still counts as connected. Otherwise it hands
        /// the shared stream to the TVA manager and copies its connected state into m_isConnected,
        /// with a user message on failure.
        /// </summary>
        private void ConnectTVA2020(ref string errorMessage)
        {

            if (this.LastReading.IsSensorConnected)
            {
                SiteFID_Monitor.WDA_ConnectionManager.Log("TVA2020 Connect attempt didnt go far because the sensor is already connected");
                this.m_lastConnectivityTime = DateTime.Now;
                m_status = "Connected";
                m_isConnected = true;
            }
            else
            {
                TVA_ConnectionManager.Connect_no_serial_port(this.m_dataStream);

                if (TVA_ConnectionManager.IsConnected)
                {
                    m_isConnected = true;
                    this.m_lastConnectivityTime = DateTime.Now;
                    m_status = "Connected";
                }
                else
                {
                    m_isConnected = false;
                    m_status = "Not Connected";
                    errorMessage = "Unable to connect TVA2020. Please put TVA into run mode and try connecting again.";
                }

                SiteFID_Monitor.WDA_ConnectionManager.Log("TVA 2020: " + m_status);
            }
        }

        private void ConnectTVA1000(ref string errorMessage)
        {

            // Same skip as the TVA2020 handshake when the last reading still counts as connected.
            if (this.LastReading.IsSensorConnected)
            {
                SiteFID_Monitor.WDA_ConnectionManager.Log("TVA Connect attempt didnt go far because the sensor is already connected");
                this.m_lastConnectivityTime = DateTime.Now;
                m_status = "Connected";
                m_isConnected = true;
            }
            else
            {
                // Any earlier WDA session is disconnected first, so the manager starts over on the
                // new stream.
                if (this.WDA_ConnectionManager.IsConnected())
                {
                    SiteFID_Monitor.WDA_ConnectionManager.Log("TVA Connected. Attempting to disconnect.");
                    this.WDA_ConnectionManager.Disconnnect();
                }

                this.WDA_ConnectionManager.Connect_no_serial_port(this.m_dataStream);

                if (this.WDA_ConnectionManager.IsConnected())
                {
                    this.m_lastConnectivityTime = DateTime.Now;
                    m_status = "Connected";
                    SiteFID_Monitor.WDA_ConnectionManager.Log("TVA: " + m_status);
                    m_isConnected = true;
                }
                else
                {
                    m_isConnected = false;
                    m_status = "No Data on Connect";

                    SiteFID_Monitor.WDA_ConnectionManager.Log("TVA: " + m_status);
                }
            }
        }


        /// <summary>
        /// The manager's IsConnected is set from Connect and then rechecked by
        /// TestIfConnectedAndRunMode; only the rechecked value decides the result.
        /// </summary>
        private void ConnectIRwin(ref string errorMessage)
        {

            if (this.LastReading.IsSensorConnected)
            {
                this.m_lastConnectivityTime = DateTime.Now;
                m_status = "Connected";
                m_isConnected = true;
            }
            else
            {
                IRwin_ConnectionManager.IsConnected = IRwin_ConnectionManager.Connect(this.m_dataStream);
                IRwin_ConnectionManager.TestIfConnectedAndRunMode();

                if (IRwin_ConnectionManager.IsConnected)
                {
                    m_isConnected = true;
                    this.m_lastConnectivityTime = DateTime.Now;
                    m_status = "Connected";
                }
                else
                {
                    m_isConnected = false;
                    m_status = "Not Connected";
                    errorMessage = "Unable to connect IRwin. Please put IRwin into a non-Ex mode and try connecting again.";
                }

                SiteFID_Monitor.WDA_ConnectionManager.Log("IRwin: " + m_status);
            }
        }

        /// <summary>
        /// Device teardown runs first, then the Bluetooth resources. A failure in either is logged
        /// and the state below is still reset, so the engine reports disconnected after every call.
        /// </summary>
        public void Disconnect()
        {
            m_status = "Disconnecting";

            try
            {
                if (UserSettingsService.Settings.SensorDeviceName == "TVA2020")
                {
                    TVA_ConnectionManager.Disconnnect();
                }
                else if (UserSettingsService.Settings.SensorDeviceName == "TVA1000")
                {
                    // Reading is stopped before the WDA manager disconnects.
                    this.WDA_ConnectionManager.StopReadingFromWDA();

                    this.WDA_ConnectionManager.Disconnnect();
                }
                else if (UserSettingsService.Settings.SensorDeviceName == "IRwin")
                {
                    IRwin_ConnectionManager.Disconnect();
                }

                this.DisposeBluetoothConnection();

            }
            catch (Exception ex)
            {
                LoggingService.Log('E', "Encountered an exception while trying to stop reading from the WDA device:" + ex.Message);
            }

            m_status = "Disconnected";
            m_isConnected = false;
            // The last reading no longer stands for a connected sensor, so the next connect does
            // its handshake.
            m_lastReading.TimeStamp = DateTime.MinValue;


            SiteFID_Monitor.WDA_ConnectionManager.Log("Connection status:" + m_status);
        }


        /// <summary>
        /// Releases reader, stream and client in that order, each in its own try, so a failure
        /// closing one still lets the others close. A field is nulled only when its close succeeds.
        /// </summary>
        public void DisposeBluetoothConnection()
        {
             try
            {
                SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID Disconnecting...");
                 if (m_streamReader != null)
                {
                    m_streamReader.Close();
                    m_streamReader.Dispose();
                    m_streamReader = null;
                    SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID Stream Reader closed and disposed of.");
                }
            }
            catch (Exception ex)
            {

            }

            try
            {
                if (m_dataStream != null)
                {
                    m_dataStream.Flush();
                    m_dataStream.Close();
                    m_dataStream = null;
                }
            }
            catch (Exception ex)
            {

            }


            try
            {
                SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID Bluetooth Disconnecting...");
                if (m_btClient != null)
                {
                    m_btClient.Close();
                    m_btClient.Dispose();
                    m_btClient = null;
                    SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID Bluetooth channel closed and disposed of.");
                }
                
            }
            catch (Exception e)
            {

            }
        
        }

        /// <summary>
        /// Brings up a connection and a new polling thread, first tearing down any running one. It
        /// disconnects a blocking client, waits up to 5 seconds for the old loop's exit signal,
        /// aborts a thread still recorded, then calls Connect. The thread starts only when Connect
        /// succeeds; otherwise errorMessage carries the handshake's message.
        /// </summary>
        public bool StartPolling(ref string errorMessage)
        {
            // If we're in the middle of polling, disconnect and pause here to give us time
            // to shutdown
            if (this.m_btClient != null && this.m_btClient.Client.Blocking)
            {
                this.Disconnect();
                // The 2 second pause gives the old loop time to notice the closed link before the
                // wait on the exit event.
                Thread.Sleep(2000);
            }

            // Wait up to 5 seconds for the previous polling loop to finish.
            this.m_evtPollingExited.WaitOne(5000, false);


            // If the previous polling thread is still there, remove it now
            if (this.m_pollingThread != null)
            {
                try
                {
                    // Errors from Abort are swallowed, and the field stays set if Abort throws.
                    this.m_pollingThread.Abort();
                    this.m_pollingThread = null;
                }
                catch (Exception e)
                {

                }
            }


            // On failure no thread is started, and the exit event stays as the previous loop left
            // it.
            bool retVal = this.Connect(ref errorMessage);
            

            if (retVal)
            {
                this.m_continuePolling = true;

                this.m_pollingThread = new Thread(new ThreadStart(this.SensorPolling));
                this.m_pollingThread.Priority = ThreadPriority.Normal;
                this.m_pollingThread.Name = "Sensor Polling Thread";
                // Cleared for every kind's loop, so a stop waits for whichever loop runs.
                this.m_evtPollingExited.Reset();
                this.m_pollingThread.Start();
            }

            return retVal;
        }


        /// <summary>
        /// Asks the loop to stop, waits up to 5 seconds for its exit signal and aborts the thread
        /// if it is still recorded. A loop that exits normally clears the thread field itself, so
        /// the abort only hits one still running.
        /// </summary>
        public void StopPolling()
        {
            this.m_continuePolling = false;

            // Wait up to 5 seconds for the polling thread to exit
            this.m_evtPollingExited.WaitOne(5000, false);


            // If the previous polling thread is still there, remove it now
            if (this.m_pollingThread != null)
            {
                try
                {
                    this.m_pollingThread.Abort();
                    this.m_pollingThread = null;
                }
                catch(Exception e)
                {
                
                }
            }
        }


        /// <summary>
        /// Uses double.Parse with the current culture and its default number styles. Any exception,
        /// including the one for null, reports false, while text such as 1e3 or a value with
        /// surrounding spaces counts as numeric.
        /// </summary>
        public static bool IsNumeric(string stringToTest)
        {
            try
            {
                double result = double.Parse(stringToTest);
                return true;
            }
            catch (Exception ex) 
            { 
                return false;
            }
       
        }


        /// <summary>
        /// Handler for the static CWDA status event; the result of UpdateDisplayStatus is not used
        /// here.
        /// </summary>
        private void StatusUpdate_ClickStatusUpdated(object sender, ClickStatusUpdateArgs e)
        {
            this.UpdateDisplayStatus(e.Status);

        }


        /// <summary>
        /// Turns one WDA result string into reading state. ACK only refreshes the timestamps; a
        /// number is parsed and stored subject to the validation counts; anything else counts as a
        /// bad read. It always returns true, so RefreshWDA reports false only when an exception
        /// escapes.
        /// </summary>
        private bool UpdateDisplayStatus(string strData)
        {

            bool retVal = true;
           

            // Note the distinction between strData being null and strData returning a string of 'Err'.
            // NULL indicates that nothing was returned from the probe - perhaps it's having trouble transmitting
            // data. When a string of 'Err' is returned from the DLL, this indicates that, although we have an
            // open connection with the bluetooth device, the data returned could not be interpreted by the DLL.
            if (!String.IsNullOrEmpty(strData) && strData != "Err" && this.WDA_ConnectionManager.IsConnected())
            {
                // ACK shows the probe is alive without carrying a value.
                if (strData == "ACK")
                {
                    m_lastReading.TimeStamp = DateTime.Now;
                    m_lastConnectivityTime = DateTime.Now;

                    // no need to update the reading!
                }
                else
                {
                   lock (m_lastReading)
                   {
                        try
                        {
                            // Any non-empty string other than Err that reaches here clears the bad
                            // count, even one that then fails to parse.
                            m_WDA_badReadCount = 0;
                            double tmpData = double.Parse(strData);
                            // Special Case?
                            if (Convert.ToInt32(tmpData) == UserSettingsService.Settings.FlameOutCode)
                            {
                                // Convert.ToInt32 rounds to the nearest integer, so a value that
                                // rounds to the code also counts as the flame-out code. That code
                                // is stored at once and restarts the good count.
                                m_WDA_goodReadCount = 0;
                                this.m_lastReading.PPM = tmpData;
                            }
                            else
                            {
                                // The compare uses the count before the increment. With a
                                // threshold of 3, counts 0 through 3 are skipped, so the fifth
                                // consecutive value after start or after a flame-out code is the
                                // first stored, and each value after it is stored too.
                                if (m_WDA_goodReadCount++ > WDA_VALIDATION_THRESHOLD)
                                {
                                     this.m_lastReading.PPM = tmpData;
                                }
                            }
                            // Both timestamps advance for every parsed value, whether or not it
                            // was stored.
                            m_lastReading.TimeStamp = DateTime.Now;
                            m_lastConnectivityTime = DateTime.Now;
                        }
                        catch (Exception ex)
                        {
                            LoggingService.Log('E', "Encountered an exception while tryign to read from the WDA probe for the string data[" + strData + "] The exception is:" + ex.Message);
                        }
                    }
                }

                // Only positive values other than the flame-out code are copied, so
                // PreFlameOutReading keeps the last real reading after a flame-out.
                if (this.m_lastReading.PPM != UserSettingsService.Settings.FlameOutCode &&
                    this.m_lastReading.PPM > 0)
                {
                    lock (this.m_preFlameOutReading)
                    {
                        this.m_preFlameOutReading.PPM = m_lastReading.PPM;
                        this.m_preFlameOutReading.TimeStamp = m_lastReading.TimeStamp;
                    }
                }


                // If we are currently in capture mode, update our capture fields
                #region Capture Mode Updates
                if (m_inCapture)
                {
                    // The flame-out code ends capture without being counted. double.MinValue, the
                    // no-reading marker, is skipped while capture continues.
                    if (m_lastReading.PPM == UserSettingsService.Settings.FlameOutCode)
                    {
                        m_inCapture = false;
                    }
                    else if (m_lastReading.PPM != double.MinValue)
                    {
                        this.m_captureItemCount++;
                        this.m_capturePPMTotal += this.m_lastReading.PPM;
                        this.m_captureAveragePPM = this.m_capturePPMTotal / m_captureItemCount;
                        if (m_lastReading.PPM > this.CaptureMaxPPM)
                        {
                            this.CaptureMaxPPM = m_lastReading.PPM;
                        }
                    }
                }
                #endregion

            }
            else
            {
                // Null, empty, Err, or a disconnected manager count as bad. With the same
                // post-increment compare, the fifth consecutive bad result sets the reading to the
                // no-reading marker double.MinValue.
                if (m_WDA_badReadCount++ > WDA_VALIDATION_THRESHOLD)
                {
                    m_lastReading.PPM = double.MinValue;
                }
            }

            // Reset the power timer so we don't turn off the screen because PowerNotifications
            // thinks the SEM device is idle
            PowerNotifications.IdleTimerReset();

            return retVal;
        }

        /// <summary>
        /// Target of updateStatlineDelegate; the body is empty.
        /// </summary>
        private void updateStatlineText(string text)
        {
        }

        private void ReadComplete(IAsyncResult iar)
        {
        }

        /// <summary>
        /// Thread entry point. It runs the loop for the configured device, then ends polling,
        /// disconnects, clears the thread field and sets the exit event. For TVA2020 and TVA1000
        /// this tail is the only cleanup, while the SiteFID and IRwin loops also do it themselves
        /// before returning here.
        /// </summary>
        private void SensorPolling()
        {
            switch (UserSettingsService.Settings.SensorDeviceName)
            {
                case "SiteFID": SensorPollSiteFID();
                    break;
                case "TVA2020": SensorPollTVA2020();
                    break;
                case "TVA1000": SensorPollTVA1000();
                    break;
                case "IRwin": SensorPollIRwin();
                    break;
            }

            

            m_continuePolling = false;
            // Capture is switched off through the field, without the total reset the InCapture
            // setter does.
            this.m_inCapture = false;

            TVAConnectionManager.Log("Exiting sensor polling loop. Disconnecting any existing sensor connections");

            this.Disconnect();

            // Set the polling thread to null
            this.m_pollingThread = null;

            // Set the event to finish.
            m_evtPollingExited.Set();
        }


        
        /// <summary>
        /// Reads text lines from the SiteFID stream, keeps numeric ones as the current PPM, and
        /// reconnects when nothing has arrived for 4 seconds. Bytes already buffered at start are
        /// read and discarded, so the first parsed line is new data.
        /// </summary>
        private void SensorPollSiteFID()
        {
            m_evtPollingExited.Reset();

            bool IsValid = false;
            bool IsNum = false;
            byte[] readBuffer = new byte[1024 * 1 + 1];
            int byteCount = 0;
            string strData = null;

            int dataCount = 0;
            // The reader that has given a line. Its Peek finds the lines it read in with that one
            // without waiting, where a reader that has not yet read would wait for the socket.
            StreamReader readerWithLines = null;

            // Start-up data is discarded, but its arrival still counts as connectivity.
            if (m_dataStream.DataAvailable)
            {
                do
                {
                    byteCount = m_dataStream.Read(readBuffer, 0, readBuffer.Length);
                    dataCount += byteCount;
                }
                while (m_dataStream.DataAvailable);
                m_lastConnectivityTime = DateTime.Now;
            }
                
            while (m_continuePolling)
            {
                IsValid = false;
                IsNum = false;
                
                // Extract the data from the sensor as long as we're connected and we have data,
                // in the socket or as lines the reader took in with the last one
                if (m_dataStream.DataAvailable || (readerWithLines == m_streamReader && m_streamReader.Peek() >= 0))
                {

                    // Read through the data stream.
                    try
                    {
                        // ReadLine blocks until a full line arrives. An exception, such as one
                        // from a closed stream, stops polling.
                        strData = m_streamReader.ReadLine();
                        // After a reconnect m_streamReader is a new object, so Peek is not
                        // consulted on it until it has returned a line of its own.
                        readerWithLines = m_streamReader;
                    }
                    catch (Exception e)
                    {
                        SiteFID_Monitor.WDA_ConnectionManager.Log("Encountered exception while trying to readLine:" + e.Message);

                        m_continuePolling = false;
                        break;
                    }

                    SiteFID_Monitor.WDA_ConnectionManager.Log("SiteFID: Raw Data Received[" +strData+ "]");


                    // Lower-casing lets the prefix test match SF in any letter case.
                    strData = strData.ToLower();

                    // If the data begins with SF, it's valid!
                    if (strData.StartsWith("sf"))
                    { 
                        // Replace removes every sf in the line, not only the prefix; for example
                        // "SF 12.5" becomes "12.5" after the trim.
                        strData = strData.Replace("sf", "");
                        strData = strData.Trim();
                        IsValid = true;
                    }
                    else
                    {
                        // SiteFID uses a 'SF' designation. However, other units that are brands
                        // of a SiteFID will not use this designation, so in this case what we do
                        // if we can't find SF in the 'header' is to trim the data and ensure that
                        // it's not an empty string. If it's numeric, then
                        strData = strData.Trim();

                        if (!String.IsNullOrEmpty(strData))
                        {
                            IsValid = true;
                        }
                    }

                    // With m_SiteFidOnly true, acceptance needs IsValid. Both branches set it for
                    // non-empty text, so any line that parses as a number is taken.
                    IsNum = IsNumeric(strData);
                    if (IsNum && (IsValid || !m_SiteFidOnly))
                    {
                        m_lastConnectivityTime = DateTime.Now;

                        lock (this.m_lastReading)
                        {
                            // Parsed again with the same current-culture rules IsNumeric used, so
                            // it does not throw for a line that passed.
                            this.m_lastReading.PPM = double.Parse(strData);
                            this.m_lastReading.TimeStamp = DateTime.Now;
                        }

                        // Same copy rule as the WDA path: only positive values other than the
                        // flame-out code reach PreFlameOutReading.
                        if (this.m_lastReading.PPM != UserSettingsService.Settings.FlameOutCode &&
                            this.m_lastReading.PPM > 0)
                        {
                            lock (this.m_preFlameOutReading)
                            {
                                this.m_preFlameOutReading.PPM = m_lastReading.PPM;
                                this.m_preFlameOutReading.TimeStamp = m_lastReading.TimeStamp;
                            }
                        }


                        // If we are currently in capture mode, update our capture fields
                        #region Capture Mode Updates
                        if (m_inCapture)
                        {
                            // Same capture rule as the WDA path: the flame-out code ends capture,
                            // and other values except the marker are counted toward total, average
                            // and maximum.
                            if (m_lastReading.PPM == UserSettingsService.Settings.FlameOutCode)
                            {
                                m_inCapture = false;
                            }
                            else if (m_lastReading.PPM != double.MinValue)
                            {
                                this.m_captureItemCount++;
                                this.m_capturePPMTotal += this.m_lastReading.PPM;
                                this.m_captureAveragePPM = this.m_capturePPMTotal / m_captureItemCount;
                                if (m_lastReading.PPM>this.CaptureMaxPPM)
                                {
                                    this.CaptureMaxPPM = m_lastReading.PPM;
                                }
                            }
                        }
                        #endregion

                    }

                }
                // Reconnect if we lost connectivity with the probe for more than 4 seconds.
                else if (m_continuePolling)
                {
                    // Give the sensor time to produce another reading!
                    Thread.Sleep(100);

                    // Four seconds without connectivity trigger up to 3 reconnect attempts, each
                    // after a 2 second pause. The attempts stop early when polling is cancelled.
                    TimeSpan ts = DateTime.Now.Subtract(m_lastConnectivityTime);
                    if (ts.TotalSeconds >= 4)
                    {
                        m_status = "Connected - No Data!";
                        int reconnect = 0;
                        bool retConnectOk = false;
                        string errorMessage = String.Empty;

                        // Loop while we can't connect to the Sensor
                        for (; (!retConnectOk) && (reconnect < 3 && this.m_continuePolling); reconnect++)
                        {
                            m_status = "Attempting Auto-Reconnect #" + (reconnect + 1);

                            Thread.Sleep(2000);

                            // A successful Connect opens a new link and reader. Data already
                            // buffered on it is drained and dropped, so reading resumes with new
                            // lines.
                            if (this.Connect(ref errorMessage) == true)
                            {
                                if (m_dataStream.DataAvailable)
                                {
                                    do
                                    {
                                        m_dataStream.Read(readBuffer, 0, readBuffer.Length);
                                    }
                                    while (m_dataStream.DataAvailable);
                                } // end if data available
                                m_lastConnectivityTime = DateTime.Now;
                                retConnectOk = true;
                            }
                            else // Can't connect
                            {
                                #region ignore available data
                                try
                                {
                                    // If the stream is null here, the exception is swallowed and
                                    // the next attempt follows.
                                    if (m_dataStream.DataAvailable)
                                    {
                                        do
                                        {
                                            m_dataStream.Read(readBuffer, 0, readBuffer.Length);
                                        }
                                        while (m_dataStream.DataAvailable);

                                        m_lastConnectivityTime = DateTime.Now;
                                        retConnectOk = true;
                                    } // end if data available
                                }
                                catch (Exception ex)
                                {

                                }
                                #endregion

                            } // End if connect is not ok
                        } // end for loop

                        // After 3 failed attempts the loop ends, and the code after it disconnects
                        // and signals exit.
                        if (!retConnectOk)
                        {
                            m_continuePolling = false;
                        }
                    }
                }


                // Reset the power timer so we don't turn off the screen because PowerNotifications
                // thinks the SEM device is idle
                PowerNotifications.IdleTimerReset();
            }

            m_continuePolling = false;
            this.m_inCapture = false;
            this.Disconnect();

            // Set the polling thread to null
            this.m_pollingThread = null;

            // Set the event to finish.
            m_evtPollingExited.Set();
        }
        

        /// <summary>
        /// Loop for the TVA2020. Each pass reads all pending lines through RefreshTVA2020; when the
        /// last reading no longer counts as connected, it checks the instrument and either restarts
        /// logging or runs a full Connect. The reading starts as double.MinValue so no stale value
        /// shows before the first line.
        /// </summary>
        private void SensorPollTVA2020()
        {
            this.m_currentReadingState = TVA2020ReadingState.ExpectingMainMenu;

            m_lastReading.PPM = double.MinValue;
            int powerResetCounter = 0;

            while (m_continuePolling)
            {
                this.RefreshTVA2020();


                if (!LastReading.IsSensorConnected && m_continuePolling)
                {
                    
                    // Give the sensor time to produce another reading!
                    Thread.Sleep(100);

                    TimeSpan ts = DateTime.Now.Subtract(m_lastConnectivityTime);
                    TVAConnectionManager.Log("No TVA2020 valid readings after " + ts.TotalSeconds.ToString() + " seconds. Aborting sensor polling.");
                    m_status = "Connected - No Data!";
                    bool retConnectOk = false;

                    // CTVA is reached through the type, not through the TVA_ConnectionManager
                    // instance used by the handshake and refresh.
                    TVAConnectionManager.CTVA.TestIfConnectedAndRunMode();


                    if (TVAConnectionManager.CTVA.IsConnected)
                    {
                        // The reading is reset to the no-value marker and the timestamps refreshed
                        // before logging restarts.
                        this.m_lastReading.PPM = double.MinValue;
                        this.m_lastConnectivityTime = DateTime.Now;
                        m_lastReading.TimeStamp = DateTime.Now;
                        retConnectOk = true;

                        // Logging is restarted only when the instrument reports run mode, with a
                        // second allowed for it to begin sending.
                        if (TVAConnectionManager.CTVA.IsRunMode)
                        {
                            TVAConnectionManager.CTVA.StartLogReading();
                            Thread.Sleep(1000);
                        }
                    }
                    else
                    {
                        string errorMessage = String.Empty;
                        // Full reconnect. Its own return value is not used; CTVA's connected state
                        // decides instead.
                        Connect(ref errorMessage);
                        retConnectOk = TVAConnectionManager.CTVA.IsConnected;
                    }

                    if (!retConnectOk)
                    {
                        this.m_continuePolling = false;
                        LoggingService.Log('E', "TVA2020 device is offline. The reconnect sequence did not succeed.");
                    }
                }

                // About three passes, of 333 ms plus refresh time each, go between idle timer
                // resets.
                Thread.Sleep(333);
                ++powerResetCounter;

                // Reset the power timer so we don't turn off the screen because PowerNotifications
                // thinks the SEM device is idle
                if (powerResetCounter >= 3)
                {
                    PowerNotifications.IdleTimerReset();
                    powerResetCounter = 0;
                }

            }

            
        }
        
        /// <summary>
        /// Drains every pending line from the TVA manager. A line containing ok has its first field
        /// parsed as PPM and counted toward capture; unless it also says no data, its remaining
        /// five fields are stored as position. A parse error jumps to the catch, which logs and
        /// empties the receive buffer while connected, so later lines in that pass are not read.
        /// </summary>
        public void RefreshTVA2020()
        {
            // Allow the sensor time to process the command we just gave it!
            Thread.Sleep(100);

            String tvaData = "";

            try
            {
                // The loop stops at the first empty string returned by GetNextLineWithCharacters.
                while ((tvaData = TVA_ConnectionManager.GetNextLineWithCharacters()).Length > 0)
                {
                    TVAConnectionManager.Log("Raw data received from TVA2020: [" + tvaData + "]");
                    tvaData = tvaData.Trim().ToLower();


                    if (!String.IsNullOrEmpty(tvaData))
                    {
                        m_lastConnectivityTime = DateTime.Now;

                        if (tvaData.Contains("ok"))
                        {
                            // Flag the fact that we know we're receiving data from the TVA. This will prevent
                            // us from writing to the port before we even have a first reference.
                            this.m_currentReadingState = TVA2020ReadingState.ReceivingData;

                            string[] split = tvaData.Split(' ');
                            // Example: "12.5 ok 45.1 -75.2 100 1.2 8" gives PPM 12.5. The rest,
                            // with ok removed and trimmed, is "45.1 -75.2 100 1.2 8", which yields
                            // latitude, longitude, altitude, resolution and satellite count in
                            // that order.
                            String s = split[0];

                            m_lastReading.PPM = Convert.ToDouble(s);
                            m_lastReading.TimeStamp = DateTime.Now;

                            if (this.m_inCapture)
                            {
                                if (m_lastReading.PPM == UserSettingsService.Settings.FlameOutCode)
                                {
                                    m_inCapture = false;
                                }
                                else if (m_lastReading.PPM != double.MinValue)
                                {
                                    this.m_captureItemCount++;
                                    this.m_capturePPMTotal += this.m_lastReading.PPM;
                                    this.m_captureAveragePPM = this.m_capturePPMTotal / m_captureItemCount;
                                    if (m_lastReading.PPM > this.CaptureMaxPPM)
                                    {
                                        this.CaptureMaxPPM = m_lastReading.PPM;
                                    }
                                }
                            }

                            if (!tvaData.Contains("no data"))
                            {
                                // extract satellite info
                                tvaData = tvaData.Substring(s.Length).Replace("ok", "");
                                tvaData = tvaData.Trim();

                                // The split is on single spaces, so doubled spaces produce empty
                                // fields and shift the values after them.
                                string[] split2 = tvaData.Split(' ');
                                // With fewer than five fields the previous position values stay.
                                if (split2.Length >= 5)
                                {
                                    m_lastReading.Latitude = split2[0];
                                    m_lastReading.Longitude = split2[1];
                                    m_lastReading.Altitude = split2[2];
                                    m_lastReading.Resolution = split2[3];
                                    m_lastReading.NumSatellites = split2[4];
                                }
                            }
                        }

                        if (tvaData.Contains("FID:") ||
                            tvaData.Contains("Stop"))
                        {
                            m_lastConnectivityTime = DateTime.Now;
                            m_lastReading.TimeStamp = DateTime.Now;
                        }

                        // A field of the line that is the code ends capture and forces the
                        // reading to the flame-out code.
                        if (Array.IndexOf(tvaData.Split(' '), UserSettingsService.Settings.FlameOutCode.ToString()) >= 0)
                        {
                            // This check runs after the ok branch, so a flame-out field wins over
                            // a PPM parsed from the same line.
                            m_inCapture = false;
                            m_lastReading.PPM = UserSettingsService.Settings.FlameOutCode;
                            m_lastReading.TimeStamp = DateTime.Now;
                            m_lastConnectivityTime = DateTime.Now;
                        }
                    }
                }

                try
                {
                    // Whatever is left in the receive buffer is cleared after each pass; failures
                    // here are ignored.
                    TVA_ConnectionManager.EmptyReceiveBuffer_no_serial_port();
                }
                catch (Exception ex)
                {
                    
                }
               
            }
            catch (Exception ex)
            {
                TVAConnectionManager.Log("Encountered an exception while interpreting data received(FIDEngine1):" + ex.Message);

                if (this.IsConnected)
                {
                    // Empty the receive buffer
                    try
                    {
                        TVA_ConnectionManager.EmptyReceiveBuffer_no_serial_port();
                    }
                    catch (Exception ex2)
                    {

                    }

                }
                    
                
            }
        }


        /// <summary>
        /// Loop for the TVA1000 through the WDA manager. Reading is started once, and each pass
        /// refreshes from the probe. When the reading no longer counts as connected and 4 seconds
        /// have passed without data, it tries up to 3 reconnects, each confirmed by a heartbeat. A
        /// false refresh returns at once, and SensorPolling's tail disconnects.
        /// </summary>
        private void SensorPollTVA1000()
        {
            // Start the data reading..no response is expected
            this.StartReadingWDA();
            int powerResetCounter = 0;


            while (m_continuePolling)
            {

                // If this returns false, disconnection has occurred/or come
                // to an error state
                if (!this.RefreshWDA())
                {
                    return;
                }

                if (!LastReading.IsSensorConnected)
                {
                    LoggingService.Log('I', "Sensor not connected(no readings received after timeout). Attempting reconnect loop.");

                    if (this.m_continuePolling)
                    {

                        // Give the sensor time to produce another reading!
                        Thread.Sleep(100);

                        TimeSpan ts = DateTime.Now.Subtract(m_lastConnectivityTime);

                        if (ts.TotalSeconds >= 4)
                        {
                            m_status = "Connected - No Data!";
                            int reconnect = 0;
                            bool retConnectOk = false;
                            string errorMessage = String.Empty;

                            // Loop while we can't connect to the Sensor
                            for (; !retConnectOk && reconnect < 3 && this.m_continuePolling; reconnect++)
                            {
                                m_status = "Attempting Auto-Reconnect #" + (reconnect + 1);
                                LoggingService.Log('I', m_status);

                                // There is no pause between attempts here; a failed Connect moves
                                // straight to the next try.
                                if (this.Connect(ref errorMessage) == true)
                                {
                                    if (SiteFID_Monitor.WDA_ConnectionManager.CWDA.SendHeartBeat())
                                    {
                                        // reconnect is the zero-based attempt index at this point,
                                        // so a first-try success logs 0.
                                        LoggingService.Log('I', String.Format("Sensor reconnected after {0} attempts.",reconnect));
                                        this.m_lastConnectivityTime = DateTime.Now;
                                        retConnectOk = true;
                                    }
                                    else
                                    {
                                        // A failed heartbeat leaves retConnectOk false, so the
                                        // loop counts it as a failed attempt and tries again while
                                        // attempts remain.
                                        this.m_lastConnectivityTime = DateTime.Now;
                                        retConnectOk = false;
                                        LoggingService.Log('W', String.Format("Warning! Sensor reconnected after {0} attempts but was unable to process a heartbeat successfully", reconnect));
                                    }
                                }
                            } // end for loop

                            if (!retConnectOk)
                            {
                                this.m_continuePolling = false;
                                LoggingService.Log('E', "WDA device is offline. The reconnect sequence did not succeed.");
                            }
                        }
                    }
                }

                // Same pacing as the TVA2020 loop: the idle timer is reset on every third 333 ms
                // pass.
                Thread.Sleep(333);


                ++powerResetCounter;
                if (powerResetCounter >= 3)
                {
                    // Reset the power timer so we don't turn off the screen because PowerNotifications
                    // thinks the SEM device is idle
                    PowerNotifications.IdleTimerReset();
                    powerResetCounter = 0;
                }

            }
        }

        /// <summary>
        /// Passes the probe's current reading string to UpdateDisplayStatus. Only an exception,
        /// which is logged here, yields false and ends the TVA1000 loop.
        /// </summary>
        private bool RefreshWDA()
        {
            try
            {
                return this.UpdateDisplayStatus(SiteFID_Monitor.WDA_ConnectionManager.CWDA.WDAProbeReading());
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', "Encountered an error while trying to refresh the WDA connection:" + ex.Message);
            }

            return false;
        }

        private void StartReadingWDA()
        {
            this.WDA_ConnectionManager.StartReadingFromWDA();
        }

        private void StopReadingWDA()
        {
            this.WDA_ConnectionManager.StopReadingFromWDA();
        }


        /// <summary>
        /// Same shape as the TVA2020 loop, but the stream is started when the IRwin reports it is
        /// not in run mode. The loop does its own disconnect and exit signal before returning to
        /// SensorPolling.
        /// </summary>
        private void SensorPollIRwin()
        {
            m_lastReading.PPM = double.MinValue;
            int powerResetCounter = 0;

            while (m_continuePolling)
            {
                this.RefreshIRwin();


                if (!LastReading.IsSensorConnected && m_continuePolling)
                {
                    // Give the sensor time to produce another reading!
                    Thread.Sleep(100);

                    TimeSpan ts = DateTime.Now.Subtract(m_lastConnectivityTime);
                    TVAConnectionManager.Log("No IRwin valid readings after " + ts.TotalSeconds.ToString() + " seconds. Aborting sensor polling.");
                    m_status = "Connected - No Data!";
                    bool retConnectOk = false;

                    IRwin_ConnectionManager.TestIfConnectedAndRunMode();


                    if (IRwin_ConnectionManager.IsConnected)
                    {
                        this.m_lastReading.PPM = double.MinValue;
                        this.m_lastConnectivityTime = DateTime.Now;
                        m_lastReading.TimeStamp = DateTime.Now;
                        retConnectOk = true;

                        if (!IRwin_ConnectionManager.IsRunMode)
                        {
                            IRwin_ConnectionManager.StartStream();
                            Thread.Sleep(1000);
                        }
                    }
                    else
                    {
                        string errorMessage = String.Empty;
                        Connect(ref errorMessage);
                        retConnectOk = IRwin_ConnectionManager.IsConnected;
                    }

                    if (!retConnectOk)
                    {
                        this.m_continuePolling = false;
                        LoggingService.Log('E', "IRwin device is offline. The reconnect sequence did not succeed.");
                    }
                }

                Thread.Sleep(333);
                ++powerResetCounter;

                // Reset the power timer so we don't turn off the screen because PowerNotifications
                // thinks the SEM device is idle
                if (powerResetCounter >= 3)
                {
                    PowerNotifications.IdleTimerReset();
                    powerResetCounter = 0;
                }

            }

            m_continuePolling = false;
            this.m_inCapture = false;
            this.Disconnect();

            // Set the polling thread to null
            this.m_pollingThread = null;

            // Set the event to finish.
            m_evtPollingExited.Set();
        }

        /// <summary>
        /// Drains pending IRwin lines. A line of at least 20 characters starting with S or X and a
        /// space carries the reading as 8 hex digits after that header; those become the PPM and,
        /// while capturing, a capture item.
        /// </summary>
        public void RefreshIRwin()
        {
            // Allow the sensor time to process the command we just gave it!
            Thread.Sleep(100);

            String irwinData = "";

            try
            {
                while ((irwinData = IRwin_ConnectionManager.GetNextLineWithCharacters()).Length > 0)
                {
                    TVAConnectionManager.Log("Raw data received from IRwin: [" + irwinData + "]");
                    irwinData = irwinData.Trim().ToLower();


                    if (!String.IsNullOrEmpty(irwinData))
                    {
                        m_lastConnectivityTime = DateTime.Now;

                        string header = irwinData.Substring(0, 2).ToUpper();

                        if (irwinData.Length >= 20)
                        {
                            if (header == "S " || header == "X ")
                            {
                                // The reading is sent as a hexadecimal encoded single precision value
                                string hexValue = irwinData.Substring(2, 8);
                                // The hex digits are parsed as a 32-bit integer; its bytes from
                                // BitConverter are reversed and read back as a single-precision
                                // float, which is widened to double.
                                int rawValue = int.Parse(hexValue, NumberStyles.HexNumber);
                                byte[] valueBytes = BitConverter.GetBytes(rawValue).Reverse().ToArray();
                                double ppm = BitConverter.ToSingle(valueBytes, 0);

                                m_lastReading.PPM = ppm;
                                m_lastReading.TimeStamp = DateTime.Now;

                                // This path has no flame-out exit for capture, so every decoded
                                // value is counted.
                                if (this.m_inCapture && m_lastReading.PPM != double.MinValue)
                                {
                                    this.m_captureItemCount++;
                                    this.m_capturePPMTotal += this.m_lastReading.PPM;
                                    this.m_captureAveragePPM = this.m_capturePPMTotal / m_captureItemCount;
                                    if (m_lastReading.PPM > this.CaptureMaxPPM)
                                    {
                                        this.CaptureMaxPPM = m_lastReading.PPM;
                                    }
                                }
                            }
                        }
                    }
                }

                try
                {
                    // As with the TVA2020, the rest of the receive buffer is cleared after each
                    // pass and failures are ignored.
                    IRwin_ConnectionManager.EmptyReceiveBuffer_no_serial_port();
                }
                catch (Exception ex)
                {

                }

            }
            catch (Exception ex)
            {
                TVAConnectionManager.Log("Encountered an exception in FIDEngine while interpreting data received from Irwin:" + ex.Message);

                if (this.IsConnected)
                {
                    // Empty the receive buffer
                    try
                    {
                        IRwin_ConnectionManager.EmptyReceiveBuffer_no_serial_port();
                    }
                    catch (Exception ex2)
                    {

                    }
                }
            }
        }

        #region IDISPOSABLE and PLUGIN imps

        public void Dispose()
        {

        }

        /// <summary>
        /// Nothing to configure; it always reports success.
        /// </summary>
        public bool ConfigurePlugIn()
        {
            return true;
        }

        public string PlugInKey { get; set; }

        /// <summary>
        /// Returns true at once. The connection result and errorMessage from the background
        /// StartPolling are not reported back to the caller.
        /// </summary>
        public bool StartPlugIn()
        {
            // The sensor of the settings is connected in the background, as the program needs it
            // from the start; polling reconnects it after that.
            BTAddress = UserSettingsService.Settings.SensorBTAddress;
            string errorMessage = null;
            // A background thread does not keep the process alive when the program exits.
            new Thread(() => StartPolling(ref errorMessage)) { IsBackground = true }.Start();
            return true;
        }

        /// <summary>
        /// Stops polling through StopPolling and always reports success.
        /// </summary>
        public bool StopPlugIn()
        {
            this.StopPolling();
            return true;
        }

        #endregion
    }
}
