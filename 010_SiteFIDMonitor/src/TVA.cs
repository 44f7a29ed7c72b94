using System.IO.Ports;
using System.Net.Sockets;

namespace SiteFID_Monitor
{
    /// <summary>
    /// A TVA2020 analyser, over Bluetooth (a network stream) or a serial port. Its readings
    /// arrive as text lines while logging is on; the other commands are single lines too.
    /// </summary>
    public class TVA : SensorTextLink
    {
        public void SetCommTraceMode(bool on)
        {
            TraceMode = on;
        }

        public bool Connect_no_serial_port(NetworkStream stream)
        {
            return Attach(stream);
        }

        /// <summary>Opens COM&lt;comPort&gt;; false when the port can't be opened.</summary>
        public bool Connect(int comPort, bool showErrors, SerialDataReceivedEventHandler dataReceived)
        {
            SerialPort port = new SerialPort("COM" + comPort);
            try
            {
                port.Open();
            }
            catch (System.Exception ex)
            {
                if (showErrors)
                {
                    LoggingService.Log('E', "Could not open COM" + comPort + ": " + ex.Message);
                }
                return false;
            }
            if (dataReceived != null)
            {
                port.DataReceived += dataReceived;
            }
            SerialPort = port;
            return Attach(port.BaseStream);
        }

        /// <summary>Resets the analyser and closes the link.</summary>
        public void ResetTVA_no_serial_port()
        {
            Send("RESET");
            Detach();
        }

        public void StartLogReading() { Send("LOG ON"); }
        public void StopLogReading() { Send("LOG OFF"); }
        public void TogglePump(bool on) { Send(on ? "PUMP ON" : "PUMP OFF"); }
        public void Ignite() { Send("IGNITE"); }
        public void EnterScreenMode() { Send("SCREEN ON"); }
        public void ExitScreenMode() { Send("SCREEN OFF"); }
        public void SendScreenExitCommand() { Send("SCREEN EXIT"); }
        public void SendScreenPush1Command() { Send("SCREEN PUSH1"); }
        public void SendRelightSequence() { Send("RELIGHT"); }
    }
}
