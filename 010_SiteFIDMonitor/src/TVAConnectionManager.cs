/*
 * Manages one shared TVA device object, created lazily through the static CTVA property, so every
 * manager instance and static caller drives the same device. The constructor reads the selected
 * comm port from user settings and logs whether the device is already connected. A connection is
 * made either through a serial port, whose number comes from settings and whose received data goes
 * to a caller-supplied handler, or over an existing network stream. Connect errors are caught and
 * written to LoggingService at error level. Log writes only in debug mode. Most other public
 * members forward straight to the shared TVA.
 */
using System;
using Brimeto.BELLENO.Mobile;
using System.Windows.Forms;
using System.IO.Ports;

namespace SiteFID_Monitor
{
    public class TVAConnectionManager
    {
        private UpdateStatusDelegate updateStatusDelegate;

        public TVAConnectionManager()
        {
            // The delegate wraps updateStatusText, which only forwards its text to Log.
            updateStatusDelegate = new UpdateStatusDelegate(updateStatusText);
            Initialize();
        }
        /// <summary>
        /// Static, so it is shared by every instance. Initialize and Connect overwrite it from
        /// settings, and a failed serial connect sets it to "0".
        /// </summary>
        public static string llCommPort = "1";//The serialport the Com 2 USB Port will be assigned after initialization

        private string lblMaxData = "";
        private string lblCurrentData = "";

        public const string TVA_Manual = "Manual";
        public const string TVA_1000_Basic = "TVA 1000 Basic";
        public const string TVA_2000_Basic = "TVA 2000 Basic";
        public const string TVA_2000_Enhanced = "TVA 2000 Enhanced";

        /// <summary>
        /// Backing field for CTVA.
        /// </summary>
        private static TVA cTVA;
        public static TVA CTVA
        {
            get
            {
                // The first read creates the TVA. The setter can replace it, and assigning null
                // makes the next read create a new one.
                if (cTVA == null)
                {
                    cTVA = new TVA();
                }
                return cTVA;
            }
            set
            {
                cTVA = value;
            }
        }

        public delegate void UpdateStatusDelegate(string text);
       
        //Initalize -------------------------------------------------------
        private void Initialize()
        {
            // The wait cursor covers the settings read and the connection check, and is restored
            // below.
            Cursor.Current = Cursors.WaitCursor;
            llCommPort = UserSettingsService.Settings.SelectedTVACommPort;
            
            // Reading CTVA here creates the shared TVA if none exists yet.
            if (CTVA.IsConnected)
                Log("Initializing TVA2020 Connection manager. TVA2020 is connected.");
            else
                Log("Initializing TVA2020 Connection manager. Handheld is not connected to TVA2020.");
            
            Cursor.Current = Cursors.Default;
        }

        //UpdateStatusText ------------------------------------------------
        private void updateStatusText(string text)
        {
           Log(text);
        }

        public static void Log(string text)
        {
            // Info messages are written only when OperateInDebugMode is set. The connect error
            // paths call LoggingService directly, so they do not depend on this setting.
            if (UserSettingsService.Settings.OperateInDebugMode)
                LoggingService.Log('I', text);
        }

        public const string ErrorFlag = "Err";
        public const string ACK_Flag = "ACK";
        public const string ACK_DATA_Flag = "ACK_DATA";

        /// <summary>
        /// Exceptions are caught and logged here, so no result reaches the caller. IsConnected
        /// shows whether the connect worked.
        /// </summary>
        public void Connect_no_serial_port(System.Net.Sockets.NetworkStream dataStream)
        {
            Log("Connecting to TVA2020");
            try
            {
                TVAConnect_no_serial_port(dataStream,true);
            }
            catch (FormatException f)
            {
                LoggingService.Log('E', "Encountered a format exception while trying to open the virtual com port:"
                    + f.Message);
            }
            catch (Exception f)
            {
                LoggingService.Log('E', "Encountered unexpected error while trying to connect to WDA: "
                    + f.Message);
            }
        }

        public void Connect(SerialDataReceivedEventHandler tva_com_port_handler)
        {           
            // The port is read again on every call, so a port changed in settings since
            // construction is used.
            llCommPort = UserSettingsService.Settings.SelectedTVACommPort;            
            int port = 1;
            try
            {
                // A setting of "3" gives port 3. A non-numeric setting such as "COM3" throws
                // FormatException, which the handler below catches.
                port = System.Convert.ToInt32(llCommPort);
                Log("Connecting to TVA2020 on port " + port); 
                TVAConnect(port, true, tva_com_port_handler);
            }
            catch (FormatException f)
            {
                // "0" records in the shared port string that this connect failed.
                llCommPort = "0";
                LoggingService.Log('E', "Encountered a format exception while trying to open the virtual com port:" 
                    + f.Message);
            }
            catch (Exception f)
            {
                llCommPort = "0";
                LoggingService.Log('E', "Encountered unexpected error while trying to connect to TVA2020: " 
                    + f.Message);
            }
            // Blocks the calling thread for 300 ms after every attempt, whether it succeeded or
            // failed.
            System.Threading.Thread.Sleep(300);
        }

        private bool TVAConnect_no_serial_port(System.Net.Sockets.NetworkStream dataStream, bool showErrors) {
            // Comm tracing is switched on before every connect, on both paths.
            CTVA.SetCommTraceMode(true);
            bool success = CTVA.Connect_no_serial_port(dataStream);
            if (success)
            {
                Log("TVA is connected");
                // The receive buffer is emptied only after a successful stream connect. The serial
                // path does not do this.
                CTVA.EmptyReceiveBuffer_no_serial_port();
            }
            else if (showErrors)
            {
                // On this path a failure only restores the default cursor. Nothing is logged.
                Cursor.Current = Cursors.Default;
            }

            return (success);
        }


        private bool TVAConnect(int comPort, bool showErrors, SerialDataReceivedEventHandler tva_com_port_handler)
        {
            CTVA.SetCommTraceMode(true);
            bool success = CTVA.Connect(comPort, true, tva_com_port_handler);
            
            if (success)
            {
                Log("TVA2020 is connected");
            }
            else
            {
                if (showErrors)
                {
                    Cursor.Current = Cursors.Default;
                }
                // This failure message goes through Log, so it appears only in debug mode.
                Log("Device unable to connect to TVA2020 on Comm Port " + comPort);
            }

            return (success);
        }
         
        /// <summary>
        /// Resets the device through the stream-path reset call, whichever path was used to
        /// connect. The method returns false only when that call throws.
        /// </summary>
        public bool Disconnnect()
        {
            bool success = true;
            try
            {
                Log("Attempting to disconnect TVA2020");
                CTVA.ResetTVA_no_serial_port();
                Log("Disconnect successful. Handheld is not connected to TVA2020.");
            }
            catch (Exception r)
            {
                success = false;
                Log("Unable to disconnect to TVA. " + r);
            }
            return success;
        }

        /// <summary>
        /// Both properties read the shared TVA, so they reflect state set through any manager
        /// instance.
        /// </summary>
        public bool IsConnected
        {
            get
            {
                return CTVA.IsConnected;
            }
        }

        public bool IsRunMode
        {
            get
            {               
                return CTVA.IsRunMode;
            }
        }

        /// <summary>
        /// This and the following commands forward directly to the shared TVA. They have no
        /// connection check or try block, so exceptions from CTVA reach the caller.
        /// </summary>
        public void StartReading()
        {           
            CTVA.StartLogReading();
        }

        public void StopReading()
        {
            CTVA.StopLogReading();
        }

        public void TogglePump(bool on)
        {
            CTVA.TogglePump(on);
        }

        public void Ignite()
        {           
            CTVA.Ignite();
        }

        public void EnterScreenMode()
        {
            CTVA.EnterScreenMode();            
        }

        public void SendScreenExitCommand()
        {            
            CTVA.SendScreenExitCommand();
        }

        public void SendScreenPush1Command()
        {
            CTVA.SendScreenPush1Command();
        }

        public void SendRelightSequence()
        {            
            CTVA.SendRelightSequence();
        }

        public void ExitScreenMode()
        {
            CTVA.ExitScreenMode();
        }

        private void ResetTVADevice(object sender, EventArgs e)
        {
            // No is the default button, so the device is reset only when the user chooses Yes.
            DialogResult dr = MessageBox.Show("Reset TVA?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
            if (dr == DialogResult.Yes)
            {
                CTVA.ResetTVA_no_serial_port();
            }
        }

        private void ExitManager(object sender, EventArgs e)
        {
            Log("Exiting TVA connection manager");
        }

        /// <summary>
        /// Returns whatever the shared TVA returns. Nothing is buffered or filtered here.
        /// </summary>
        public string GetLineString_no_serial_port()
        {
            return(CTVA.GetLineString_no_serial_port());
        }

        public string GetNextLineWithCharacters()
        {
            return CTVA.GetNextLineWithCharacters();
        }

        public void EmptyReceiveBuffer_no_serial_port()
        {
            CTVA.EmptyReceiveBuffer_no_serial_port();
        }
    }
}
