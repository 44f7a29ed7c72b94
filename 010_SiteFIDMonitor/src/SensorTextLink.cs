using System;
using System.IO;
using System.Text;
using System.Threading;

namespace SiteFID_Monitor
{
    /// <summary>
    /// A text-line link to a sensor (TVA2020, IRwin): commands go out as ASCII lines ending in
    /// CR LF; what comes back is split into lines as it arrives.
    /// </summary>
    public abstract class SensorTextLink
    {
        private Stream m_stream;
        private readonly StringBuilder m_received = new StringBuilder();
        private bool m_isConnected;

        public bool IsConnected
        {
            get { return m_isConnected; }
            set { m_isConnected = value; }
        }

        /// <summary>The sensor answered STATUS with a line that says it is running.</summary>
        public bool IsRunMode { get; private set; }

        /// <summary>When on, each line sent and received is written to the log in debug mode.</summary>
        public bool TraceMode { get; set; }

        protected bool Attach(Stream stream)
        {
            m_stream = stream;
            m_received.Length = 0;
            m_isConnected = stream != null && stream.CanRead && stream.CanWrite;
            return m_isConnected;
        }

        protected void Detach()
        {
            if (m_stream != null)
            {
                try { m_stream.Close(); } catch (IOException) { }
            }
            m_stream = null;
            m_isConnected = false;
            IsRunMode = false;
        }

        protected void Send(string command)
        {
            if (m_stream == null)
            {
                return;
            }
            if (TraceMode)
            {
                TVAConnectionManager.Log("Sensor <- " + command);
            }
            byte[] bytes = Encoding.ASCII.GetBytes(command + "\r\n");
            try
            {
                m_stream.Write(bytes, 0, bytes.Length);
            }
            catch (IOException)
            {
                m_isConnected = false;
            }
        }

        /// <summary>Asks for the sensor's state: connected when a line comes within a second,
        /// in run mode when the sensor's STATUS answer says "run".</summary>
        public void TestIfConnectedAndRunMode()
        {
            EmptyReceiveBuffer_no_serial_port();
            Send("STATUS");
            bool answered = false;
            string reply = string.Empty;
            for (int i = 0; i < 10 && !reply.StartsWith("status"); i++)
            {
                Thread.Sleep(100);
                reply = GetNextLineWithCharacters().ToLower();
                answered |= reply.Length > 0;
            }
            m_isConnected = answered;
            IsRunMode = reply.StartsWith("status") && reply.Contains("run");
        }

        /// <summary>Everything received and not yet read.</summary>
        public string GetLineString_no_serial_port()
        {
            ReadAvailable();
            string text = m_received.ToString();
            m_received.Length = 0;
            return text;
        }

        /// <summary>The next received line that has characters, or "" when no whole line is left.</summary>
        public string GetNextLineWithCharacters()
        {
            ReadAvailable();
            while (true)
            {
                string text = m_received.ToString();
                int end = text.IndexOf('\n');
                if (end < 0)
                {
                    return string.Empty;
                }
                m_received.Remove(0, end + 1);
                string line = text.Substring(0, end).Trim();
                if (line.Length > 0)
                {
                    if (TraceMode)
                    {
                        TVAConnectionManager.Log("Sensor -> " + line);
                    }
                    return line;
                }
            }
        }

        public void EmptyReceiveBuffer_no_serial_port()
        {
            ReadAvailable();
            m_received.Length = 0;
        }

        private void ReadAvailable()
        {
            System.Net.Sockets.NetworkStream network = m_stream as System.Net.Sockets.NetworkStream;
            System.IO.Ports.SerialPort serial = SerialPort;
            byte[] buffer = new byte[1024];
            try
            {
                while ((network != null && network.DataAvailable) || (serial != null && serial.IsOpen && serial.BytesToRead > 0))
                {
                    int read = m_stream.Read(buffer, 0, buffer.Length);
                    if (read <= 0)
                    {
                        break;
                    }
                    m_received.Append(Encoding.ASCII.GetString(buffer, 0, read));
                }
            }
            catch (Exception)
            {
                m_isConnected = false;
            }
        }

        /// <summary>The serial port the link goes through, if it is one.</summary>
        protected System.IO.Ports.SerialPort SerialPort { get; set; }
    }
}
