/*
 * Thin controller over one shared WDA instance, which the static CWDA property creates on first
 * use and every manager reuses. Constructing a manager loads the selected comm port and logs the
 * connection state. Connect_no_serial_port attaches a network stream, StartReadingFromWDA sends
 * the sampling commands for the model chosen in user settings, StopReadingFromWDA ends sampling,
 * and Disconnnect resets the device. Relight and string commands are scripts in which H, M and S
 * send heartbeat, menu and select and a digit waits that many seconds, blocking the calling
 * thread. Log writes only in debug mode, while connection exceptions go straight to the error log.
 */
using System;
using System.Net.Sockets;
using System.Windows.Forms;

using SiteFID_Monitor;

namespace SiteFID_Monitor
{
    public class WDA_ConnectionManager
    {
        public WDA_ConnectionManager()
        {
            // The delegate points to updateStatusText, which only forwards to Log.
            updateStatusDelegate = new UpdateStatusDelegate(updateStatusText);
            Initialize();
        }

        #region Constants

        public const string WDA_Manual = "Manual";
        public const string WDA_1000_Basic = "WDA 1000 Basic";
        public const string WDA_2000_Basic = "WDA 2000 Basic";
        public const string WDA_2000_Enhanced = "WDA 2000 Enhanced";
        public const string ErrorFlag = "Err";
        public const string ACK_Flag = "ACK";
        public const string ACK_DATA_Flag = "ACK_DATA";

        #endregion

        #region Declarations

        // Declare a sockets stream
        private NetworkStream m_dataStream;

        // declare the delegate used to update status text.
        public delegate void UpdateStatusDelegate(string text);


        /// <summary>
        /// Static, so every manager shares one device object; the setter can replace it.
        /// </summary>
        static private WDA cWDA;
        static public WDA CWDA
        {
            get
            {
                if (cWDA == null)
                {
                    cWDA = new WDA();
                }
                return cWDA;
            }
            set
            {
                cWDA = value;
            }
        }

        /// <summary>
        /// Starts as "1" and is replaced with the user's selected comm port whenever a manager is
        /// constructed.
        /// </summary>
        public static String llCommPort = "1";

        #endregion

        #region Event handlers

        private string lblMaxData = "";
        private string lblCurrentData = "";

        private UpdateStatusDelegate updateStatusDelegate;
        #endregion


        private void Initialize()
        {
            Cursor.Current = Cursors.WaitCursor;

            llCommPort = UserSettingsService.Settings.SelectedWDACommPort;

            // Reading CWDA here creates the WDA instance if none exists yet. A Manual selection is
            // reported as connected whatever IsConnected returns.
            if (CWDA.IsConnected ||
                UserSettingsService.Settings.SelectedWDA == WDA_Manual)
            {
                if (UserSettingsService.Settings.SelectedWDA == WDA_Manual)
                {
                    Log("WDA is manually connected.");
                }
                else
                {
                    Log("WDA is connected.");
                }
            }
            else
            {
                Log("Handheld is not connected to WDA.");
            }

            Cursor.Current = Cursors.Default;
        }

        private void updateStatusText(string text)
        {
            Log(text);
        }

        /// <summary>
        /// Informational messages are written only in debug mode and dropped otherwise.
        /// </summary>
        public static void Log(string text)
        {
            if (UserSettingsService.Settings.OperateInDebugMode == true)
            {
                LoggingService.Log('I', text);
            }
        }

        public void Connect_no_serial_port(NetworkStream dataStream)
        {
            Log("Connecting to WDA 2000");

            // Exceptions are logged and swallowed, and the inner call's bool result is discarded,
            // so callers learn the outcome only through IsConnected.
            try
            {
                WDAConnect_no_serial_port(dataStream, true);
            }
            catch (FormatException fe)
            {
                LoggingService.Log('E', "Encountered a format exception while trying to open the virtual com port:" + fe.Message);
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', "Encountered unexpected error while trying to connect to WDA: " + ex.Message);
            }
        }

        private bool WDAConnect_no_serial_port(NetworkStream dataStream, bool showErrors)
        {
            CWDA.SetCommTraceMode(true);
            // Passes true to the device; showErrors only decides whether the cursor is reset when
            // the connection fails. On success, the Bluetooth buffer is flushed.
            bool isConnected = CWDA.Connect_no_serial_port(dataStream, true);

            if (isConnected == true)
            {
                Log("WDA is connected");
                CWDA.flushBluetoothBuffer(false);
            }
            else
            {
                if (showErrors == true)
                {
                    Cursor.Current = Cursors.Default;
                }
            }
            return isConnected;
        }

        /// <summary>
        /// Returns false only when ResetWDA throws; the exception text goes to the debug-only log.
        /// </summary>
        public Boolean Disconnnect()
        {
            Boolean result = true;
            try
            {
                Log("WDA Reset start");
                CWDA.ResetWDA();
                Log("WDA Reset end. Handheld is not connected to WDA");
            }
            catch (Exception ex)
            {
                result = false;
                Log("Unable to disconnect to WDA. " + ex.ToString());
            }
            return result;
        }

        public void StartReadingFromWDA()
        {
            this.StartRead();
        }

        public bool IsConnected()
        {
            return CWDA.IsConnected;
        }

        public void StartTimer()
        {
            CWDA.StartTimer();
        }

        public void StopTimer()
        {
            CWDA.StopTimer();
        }

        private void StartRead()
        {
            Log("Attempting to start reading from the WDA device");

            this.lblMaxData = "";

            // Nothing is sent while disconnected, and StartTime stays unchanged. The first model
            // check is a separate if, but the setting can equal only one model name, so at most
            // one command sequence runs. Manual or any other value sends nothing but still stamps
            // StartTime.
            if (CWDA.IsConnected)
            {
                if (UserSettingsService.Settings.SelectedWDA == WDA_1000_Basic)
                {
                    CWDA.SendHeartBeat();
                    CWDA.StartProbeSampling1000();

                }

                if (UserSettingsService.Settings.SelectedWDA == WDA_2000_Basic)
                {
                    CWDA.SendHeartBeat();
                    CWDA.SendSetBasicProbe();
                    CWDA.StartProbeSampling1000();

                }
                else if (UserSettingsService.Settings.SelectedWDA == WDA_2000_Enhanced)
                {
                    CWDA.SendHeartBeat();
                    CWDA.SendSetEnhancedProbe();
                    CWDA.StartEnhProbeSampling();
                }

                CWDA.StartTime = System.DateTime.Now;
            }
        }

        private void StopRead()
        {
            Log("Attempting to stop reading from the WDA device");

            // StopProbeSampling1000 is sent whatever model is selected and whether or not the
            // device is connected; PeakRead is then zeroed and StopTime stamped.
            CWDA.StopProbeSampling1000();

            CWDA.PeakRead = 0;
            CWDA.StopTime = System.DateTime.Now;
        }

        public void StopReadingFromWDA()
        {
            this.StopRead();
        }

        private void ResetWDADevice(Object sender, EventArgs e)
        {
            // The second button, No, is the default, so the device resets only after an explicit
            // Yes.
            DialogResult r = MessageBox.Show("Reset WDA?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
            if (r == DialogResult.Yes)
            {
                CWDA.ResetWDA();
            }
        }

        private void GetMiFWVersion(Object sender, EventArgs e)
        {
            int nMajor = 0;
            int nMinor = 0;
            int nBuild = 0;

            String strVersionText = "";

            // Formats the three out values as, for example, "Version 1.2.3".
            CWDA.GetFWVersion(out nMajor, out nMinor, out nBuild);
            strVersionText = "Version " + nMajor + "." + nMinor + "." + nBuild;
            Log(strVersionText);
        }

        private void SendHeartBeat()
        {
            Log("SendingHeartBeat");
            CWDA.SendHeartBeat();
        }

        private void ExitManager(Object sender, EventArgs e)
        {
            Log("Exiting WDA connection manager");
        }

        private void SendMenuCommand()
        {
            Log("Sending Menu Command to WDA");

            CWDA.SendMenuCommand();
        }

        private void miSelectCommand_Click(Object sender, EventArgs e)
        {
            Log("Sending Select Command to WDA");

            CWDA.SendSelectCommand();
        }

        public void SendRelightWDA()
        {
            Log("Sending request to Relight WDA");

            string sCommand = "H1S1S1S";

            Cursor.Current = Cursors.WaitCursor;

            this.ProcessStringCommand(sCommand);

            // Script H1S1S1S runs heartbeat, 1 s, select, 1 s, select, 1 s, select. Its 3 s of
            // pauses plus this 5 s sleep block the caller for about 8 s under the wait cursor.
            System.Threading.Thread.Sleep(5000);

            Cursor.Current = Cursors.Default;
        }

        public void SendFirstRelightWDA()
        {
            Log("Sending request for first relight WDA");

            // Script H5M5S runs heartbeat, 5 s, menu, 5 s, select: about 10 s of blocking, with no
            // trailing sleep.
            string sCommand = "H5M5S";

            Cursor.Current = Cursors.WaitCursor;

            this.ProcessStringCommand(sCommand);

            Cursor.Current = Cursors.Default;
        }

        // Digits are throttles that allow the device to keep up with commands
        private void ProcessStringCommand(string sCommand)
        {
            // Characters are handled in order. A digit d sleeps d × 1000 ms, and 0 adds no wait.
            // H, M and S are matched after ToUpper, so lower case works too; any other character
            // is skipped, and an empty script sends nothing.
            for (int i = 0; i < sCommand.Length; i++)
            {
                string ch = sCommand.Substring(i, 1);
                if (ch == "1" || ch == "2" || ch == "3" || ch == "4" || ch == "5" || ch == "6" || ch == "7" || ch == "8" || ch == "9" || ch == "0")
                    System.Threading.Thread.Sleep(int.Parse(ch) * 1000);
                else
                {
                    switch (ch.ToUpper())
                    {
                        case "H":
                            CWDA.SendHeartBeat();
                            break;
                        case "M":
                            CWDA.SendMenuCommand();
                            break;
                        case "S":
                            CWDA.SendSelectCommand();
                            break;
                    }
                }
            }
        }

        private void SendStringCommandToWDA(string command)
        {
            Log("Sending string command to WDA:" + command);

            Cursor.Current = Cursors.WaitCursor;

            this.ProcessStringCommand(command);

            // Same flow as the relight helpers but for any script, followed by a fixed 5 s pause
            // before the cursor is restored.
            System.Threading.Thread.Sleep(5000);

            Cursor.Current = Cursors.Default;
        }
    }
}
