// Stand-in for the gas sensors SiteFID Monitor reads over Bluetooth. It listens on 127.0.0.1 on
// each port of the devices file (the Bluetooth stand-in's, "<address> <port> <kind> <name>" a
// line) and speaks the protocol of its kind, as the program reads it:
//   SiteFID  ASCII lines "SF <ppm>"; takes "fire on".
//   TVA1000  the WDA adapter's binary frames (02 len-hi len-lo payload 03): login, logout, erase,
//            heartbeat, start/stop sampling, basic/enhanced mode, get reading, reset; streams
//            basic or enhanced reading frames while sampling in those modes.
//   TVA2020  text lines "<ppm> ok no data"; takes STATUS, LOG ON/OFF, RESET and the screen and
//            relight commands of the program's TVA class.
//   IRwin    text lines "S <ppm as the IEEE float's four bytes in hex, least significant
//            first> ..."; takes STATUS, STREAM ON/OFF.
// The readings come from the readings file, one ppm value a line, each held for the given
// seconds (1 by default) and the file repeated; a flame-out is written as the sensor writes it
// (-100 SiteFID, -999 TVA1000, -99 TVA2020). Every value sent and command taken is printed.
//   mono Instrument.exe <devices file> <readings file> [seconds a reading]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Instrument
{
    public static class Program
    {
        private static double[] s_values;
        private static double s_secondsPerReading = 1;
        private static readonly DateTime s_start = DateTime.Now;
        private static readonly object s_logLock = new object();

        /// <summary>The reading of the file for now.</summary>
        public static double CurrentValue
        {
            get
            {
                int index = (int)(DateTime.Now.Subtract(s_start).TotalSeconds / s_secondsPerReading);
                return s_values[index % s_values.Length];
            }
        }

        public static int MillisecondsPerReading
        {
            get { return (int)(s_secondsPerReading * 1000); }
        }

        public static void SetReadings(double[] values, double secondsPerReading)
        {
            s_values = values;
            s_secondsPerReading = secondsPerReading;
        }

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: Instrument.exe <devices file> <readings file> [seconds a reading]");
                return 2;
            }
            List<double> values = new List<double>();
            foreach (string line in File.ReadAllLines(args[1]))
            {
                if (line.Trim().Length > 0)
                    values.Add(double.Parse(line.Trim(), CultureInfo.InvariantCulture));
            }
            SetReadings(values.ToArray(), args.Length > 2 ? double.Parse(args[2], CultureInfo.InvariantCulture) : 1);

            Start(args[0]);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>Listens on the ports of the devices file, each on a background thread.</summary>
        public static void Start(string devicesFile)
        {
            foreach (InTheHand.Net.DeviceEntry device in InTheHand.Net.DevicesFile.Read(devicesFile))
            {
                int port = device.Port;
                string kind = device.Kind;
                TcpListener listener = new TcpListener(IPAddress.Loopback, port);
                listener.Start();
                Log(kind + " on 127.0.0.1:" + port);
                new Thread(() => Accept(listener, kind)) { IsBackground = true }.Start();
            }
        }

        private static void Accept(TcpListener listener, string kind)
        {
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                Log(kind + ": connected");
                Session session;
                switch (kind)
                {
                    case "SiteFID": session = new SiteFidSession(); break;
                    case "TVA1000": session = new WdaSession(); break;
                    case "TVA2020": session = new TextSession(kind, v => Format(v) + " ok no data"); break;
                    case "IRwin": session = new TextSession(kind, v => "S " + FloatHex(v) + " PPM CH4 OK"); break;
                    default: throw new ArgumentException("Unknown kind " + kind);
                }
                session.Kind = kind;
                session.Stream = client.GetStream();
                Thread serve = new Thread(session.Run);
                serve.IsBackground = true;
                serve.Start();
            }
        }

        public static string Format(double value)
        {
            return value.ToString("0.##", CultureInfo.InvariantCulture);
        }

        public static string FloatHex(double value)
        {
            byte[] bytes = BitConverter.GetBytes((float)value);
            if (!BitConverter.IsLittleEndian)
                Array.Reverse(bytes);
            return BitConverter.ToString(bytes).Replace("-", "");
        }

        public static void Log(string text)
        {
            lock (s_logLock)
            {
                Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + text);
            }
        }
    }
}
