// The sensor protocols of the stand-in instrument, one session a connection (see Program.cs).
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Instrument
{
    public abstract class Session
    {
        public string Kind;
        public NetworkStream Stream;
        /// <summary>
        /// Close sets this false, and a failed write, RESET, the end of input or a read error all
        /// reach Close; both the reading and the sending loop of a session stop on it.
        /// </summary>
        protected volatile bool Open = true;
        private readonly object m_writeLock = new object();

        public abstract void Run();

        protected void Write(byte[] bytes)
        {
            lock (m_writeLock)
            {
                try
                {
                    Stream.Write(bytes, 0, bytes.Length);
                }
                catch (Exception)
                {
                    Close();
                }
            }
        }

        protected void WriteLine(string line)
        {
            Program.Log(Kind + " -> " + line);
            Write(Encoding.ASCII.GetBytes(line + "\r\n"));
        }

        protected void Close()
        {
            if (Open)
            {
                Open = false;
                Stream.Close();
                Program.Log(Kind + ": closed");
            }
        }

        /// <summary>Sends the current value each reading time while the session is open.</summary>
        protected void SendReadings(Func<bool> sending, Action<double> send)
        {
            while (Open)
            {
                if (sending())
                    send(Program.CurrentValue);
                Thread.Sleep(Program.MillisecondsPerReading);
            }
        }

        /// <summary>Reads lines from the program, handing each to take, until the connection ends.</summary>
        protected void ReadLines(Action<string> take)
        {
            StreamReader reader = new StreamReader(Stream, Encoding.ASCII);
            try
            {
                string line;
                while (Open && (line = reader.ReadLine()) != null)
                {
                    if (line.Trim().Length > 0)
                    {
                        Program.Log(Kind + " <- " + line.Trim());
                        // Commands are upper-cased before matching, so "stream on" and "STREAM ON"
                        // are the same, and a SiteFID "fire on" arrives as "FIRE ON".
                        take(line.Trim().ToUpperInvariant());
                    }
                }
            }
            catch (Exception)
            {
            }
            Close();
        }
    }

    /// <summary>SiteFID: a reading line each reading time; "fire on" relights (it is only acknowledged here).</summary>
    public class SiteFidSession : Session
    {
        public override void Run()
        {
            // Every line read is logged and dropped: this stub sends no reply to any command,
            // "fire on" included, and the readings go on unchanged.
            new Thread(() => ReadLines(line => { })) { IsBackground = true }.Start();
            SendReadings(() => true, v => WriteLine("SF " + Program.Format(v)));
        }
    }

    /// <summary>TVA2020 and IRwin: reading lines while logging (streaming), which they do from the start.</summary>
    public class TextSession : Session
    {
        private readonly Func<double, string> m_line;
        private volatile bool m_streaming = true;

        public TextSession(string kind, Func<double, string> line)
        {
            Kind = kind;
            m_line = line;
        }

        public override void Run()
        {
            new Thread(() => ReadLines(Take)) { IsBackground = true }.Start();
            SendReadings(() => m_streaming, v => WriteLine(m_line(v)));
        }

        private void Take(string command)
        {
            // Both kinds take both command sets (LOG and STREAM); any other command, the screen
            // and relight ones among them, is logged and changes nothing, and RESET just ends the
            // connection.
            switch (command)
            {
                case "STATUS":
                    WriteLine(m_streaming ? "STATUS RUN" : "STATUS IDLE");
                    break;
                case "LOG ON":
                case "STREAM ON":
                    m_streaming = true;
                    break;
                case "LOG OFF":
                case "STREAM OFF":
                    m_streaming = false;
                    break;
                case "RESET":
                    Close();
                    break;
            }
        }
    }

    /// <summary>
    /// TVA1000 behind the WDA adapter: frames 02 len-hi len-lo payload 03 both ways. Replies start
    /// with F0 (ACK); a reading frame streamed while sampling starts with F2 (ACK_DATA).
    /// </summary>
    public class WdaSession : Session
    {
        private const byte STX = 0x02, ETX = 0x03, ACK = 0xF0, ACK_DATA = 0xF2, TYPE_PPM = 0x98;
        private const int PRIME = 97544947;
        private static readonly byte[] Dividers = { 0x80, 0x82, 0x84, 0x88 };

        private bool m_loggedIn;
        private string m_mode = "polled";
        private volatile bool m_sampling;
        private DateTime m_lastCommand = DateTime.MinValue;
        private double m_peak;

        public override void Run()
        {
            new Thread(SendFrames) { IsBackground = true }.Start();
            try
            {
                while (Open)
                {
                    byte[] payload = ReadFrame();
                    if (payload == null)
                        break;
                    m_lastCommand = DateTime.Now;
                    Take(payload);
                }
            }
            catch (Exception)
            {
            }
            Close();
        }

        private byte[] ReadFrame()
        {
            int b;
            while ((b = Stream.ReadByte()) != STX)
            {
                if (b < 0)
                    return null;
            }
            int length = (Stream.ReadByte() << 8) | Stream.ReadByte();
            byte[] payload = new byte[length];
            for (int i = 0; i < length; i++)
                payload[i] = (byte)Stream.ReadByte();
            return Stream.ReadByte() == ETX ? payload : new byte[0];
        }

        private void Reply(params byte[] payload)
        {
            byte[] frame = new byte[payload.Length + 4];
            frame[0] = STX;
            frame[1] = (byte)(payload.Length >> 8);
            frame[2] = (byte)payload.Length;
            payload.CopyTo(frame, 3);
            frame[frame.Length - 1] = ETX;
            Write(frame);
        }

        private void Take(byte[] payload)
        {
            if (payload.Length == 0)
                return;
            byte command = payload[0];
            Program.Log(Kind + " <- command " + command.ToString("X2") + (payload.Length > 1 ? " " + BitConverter.ToString(payload, 1) : ""));
            if (command == 0x27)
            {
                byte status = LoginStatus(payload);
                m_loggedIn = status == 0;
                Reply(ACK, status);
                return;
            }
            if (!m_loggedIn)
            {
                Reply(0xF1);
                return;
            }
            switch (command)
            {
                case 0x01:
                    Reply(PolledReading(Program.CurrentValue));
                    break;
                case 0x02:
                case 0x0A:
                    m_sampling = true;
                    Reply(ACK);
                    break;
                case 0x03:
                    m_sampling = false;
                    Reply(ACK);
                    break;
                case 0x08:
                    m_mode = "basic";
                    Reply(ACK);
                    break;
                case 0x09:
                    m_mode = "enhanced";
                    Reply(ACK);
                    break;
                case 0x22:
                    Reply(ACK, 1, 0, 0);
                    break;
                case 0x25:
                    Reply(ACK);
                    Close();
                    break;
                case 0x26:
                    Reply(ACK, (byte)(m_sampling ? 1 : 0));
                    break;
                case 0x28:
                    m_loggedIn = false;
                    Reply(ACK, 0);
                    break;
                // Any command not listed above gets a bare acknowledgement and changes nothing in
                // this stub.
                default:
                    Reply(ACK);
                    break;
            }
        }

        /// <summary>0 logged in; 2 when the six check bytes are not the SID bytes times PRIME.</summary>
        private static byte LoginStatus(byte[] payload)
        {
            if (payload.Length != 14)
                return 2;
            bool sidGiven = false;
            for (int i = 0; i < 6; i++)
            {
                sidGiven |= payload[1 + i] != 0;
                if (payload[7 + i] != (byte)(payload[1 + i] * PRIME))
                    return 2;
            }
            return (byte)(sidGiven ? 0 : 2);
        }

        /// <summary>The reply to "get reading": valid, value (sign and 15 bits), flags (divider,
        /// FID, ppm), the peak the same way, and a bar graph percent.</summary>
        private byte[] PolledReading(double value)
        {
            // The peak is the highest value polled over this connection; it is never cleared in
            // this stub, and values streamed by SendFrames do not raise it.
            m_peak = Math.Max(m_peak, value);
            byte[] reply = new byte[9];
            reply[0] = ACK;
            reply[1] = 0;
            Encode(value, reply, 2);
            Encode(m_peak, reply, 5);
            reply[8] = (byte)Math.Max(0, Math.Min(100, value / 10));
            Program.Log(Kind + " -> reading " + Program.Format(value));
            return reply;
        }

        private static void Encode(double value, byte[] buffer, int at)
        {
            int divider = 3;
            while (divider > 0 && Math.Abs(value) * Math.Pow(10, divider) > 32767)
                divider--;
            int raw = (int)Math.Min(32767, Math.Round(Math.Abs(value) * Math.Pow(10, divider)));
            buffer[at] = (byte)((raw >> 8) | (value < 0 ? 0x80 : 0));
            buffer[at + 1] = (byte)raw;
            buffer[at + 2] = (byte)((divider << 6) | 0x10 | 0x04);
        }

        /// <summary>The value as width characters and the divider code that scales them back.</summary>
        private static string Digits(double value, int width, out byte dividerCode)
        {
            for (int divider = 3; divider >= 0; divider--)
            {
                string text = Math.Round(value * Math.Pow(10, divider)).ToString("0", System.Globalization.CultureInfo.InvariantCulture);
                if (text.Length <= width)
                {
                    dividerCode = Dividers[divider];
                    return text.PadLeft(width);
                }
            }
            dividerCode = Dividers[0];
            return new string('9', width);
        }

        /// <summary>Streams a reading frame each reading time while sampling in basic or enhanced mode,
        /// keeping quiet for a moment after a command so its reply comes alone.</summary>
        private void SendFrames()
        {
            while (Open)
            {
                Thread.Sleep(Program.MillisecondsPerReading);
                if (!m_sampling || m_mode == "polled" || DateTime.Now.Subtract(m_lastCommand).TotalMilliseconds < 300)
                    continue;
                double value = Program.CurrentValue;
                byte divider;
                if (m_mode == "basic")
                {
                    string digits = Digits(value, 4, out divider);
                    // Byte 6 of this payload and bytes 7 and 9 of the enhanced record below are
                    // left zero in this stub.
                    byte[] payload = new byte[8];
                    payload[0] = ACK_DATA;
                    Encoding.ASCII.GetBytes(digits, 0, 4, payload, 1);
                    payload[5] = divider;
                    payload[7] = TYPE_PPM;
                    Reply(payload);
                }
                else
                {
                    string digits = Digits(value, 5, out divider);
                    byte[] record = new byte[10];
                    record[0] = STX;
                    Encoding.ASCII.GetBytes(digits, 0, 5, record, 1);
                    record[6] = divider;
                    record[8] = TYPE_PPM;
                    Reply(record);
                }
                Program.Log(Kind + " -> " + m_mode + " frame " + Program.Format(value));
            }
        }
    }
}
