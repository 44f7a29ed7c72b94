// Stand-in for a phone's AT command modem. It listens on 127.0.0.1 at the given port and answers
// each connection as a GSM phone in text mode does: it echoes what it gets (ATE0/ATE1), ends
// each command with OK or ERROR, prompts "> " for the text of AT+CMGS and AT+CMGW (ended by
// Ctrl-Z, cancelled by Esc), keeps the messages written with AT+CMGW in its store and gives them
// back with AT+CMGR, deletes them with AT+CMGD, tells their count with AT+CPMS, and answers a
// dial (ATD...) with NO CARRIER, as it has no line. Every line taken and answer given is printed.
//   mono Modem.exe <port>
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Modem
{
    /// <summary>
    /// Start runs an accept loop on a background thread and gives each connection its own
    /// background thread running Serve, while Main only keeps the process alive. Serve reads one
    /// byte at a time: after the prompt the bytes build the message text until Ctrl-Z or Esc, and
    /// otherwise they build a command line ended by a carriage return. Echo and the pending number
    /// belong to one connection, but the store and reference counter are static, so all connections
    /// share them.
    /// </summary>
    public static class Program
    {
        private const int StoreSize = 20;
        private static readonly Encoding s_latin1 = Encoding.GetEncoding("iso-8859-1");
        /// <summary>
        /// Kept only in memory, so stored messages are lost when the process ends, unlike a phone's
        /// SIM store.
        /// </summary>
        private static readonly SortedDictionary<int, string[]> s_store = new SortedDictionary<int, string[]>();
        private static int s_lastReference;

        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: Modem.exe <port>");
                return 2;
            }
            Start(int.Parse(args[0]));
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        public static void Start(int port)
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("modem on 127.0.0.1:" + port);
            new Thread(delegate ()
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(delegate () { Serve(client); }) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
        }

        private static void Serve(TcpClient client)
        {
            NetworkStream stream = client.GetStream();
            bool echo = true;
            string pendingNumber = null;
            bool storing = false;
            StringBuilder line = new StringBuilder();
            try
            {
                int b;
                while ((b = stream.ReadByte()) >= 0)
                {
                    char c = (char)b;
                    if (echo)
                        Send(stream, c.ToString(), false);
                    if (pendingNumber != null)
                    {
                        // The text of a message, after the prompt.
                        if (c == (char)27)
                        {
                            pendingNumber = null;
                            line.Length = 0;
                            Send(stream, "\r\nOK\r\n", true);
                        }
                        else if (c == (char)26)
                        {
                            string text = line.ToString();
                            line.Length = 0;
                            Send(stream, storing ? Store(pendingNumber, text) : Sent(pendingNumber, text), true);
                            pendingNumber = null;
                        }
                        else
                            line.Append(c);
                        continue;
                    }
                    if (c != '\r')
                    {
                        if (c != '\n')
                            line.Append(c);
                        continue;
                    }
                    string command = line.ToString().Trim();
                    line.Length = 0;
                    if (command.Length == 0)
                        continue;
                    Console.WriteLine("command " + command);
                    string upper = command.ToUpperInvariant();
                    if (upper == "ATE0" || upper == "ATE1")
                    {
                        echo = upper == "ATE1";
                        Send(stream, "\r\nOK\r\n", true);
                    }
                    else if (upper.StartsWith("AT+CMGS=") || upper.StartsWith("AT+CMGW="))
                    {
                        pendingNumber = command.Substring(8).Trim('"');
                        storing = upper.StartsWith("AT+CMGW");
                        Send(stream, "\r\n> ", true);
                    }
                    else
                        Send(stream, Answer(upper, command), true);
                }
            }
            catch (IOException)
            {
            }
            client.Close();
        }

        private static void Send(Stream stream, string text, bool print)
        {
            if (print)
                Console.WriteLine("  -> " + text.Replace("\r", "\\r").Replace("\n", "\\n"));
            byte[] bytes = s_latin1.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static string Sent(string number, string text)
        {
            Console.WriteLine("  message to " + number + ": " + text);
            return "\r\n+CMGS: " + Interlocked.Increment(ref s_lastReference) + "\r\n\r\nOK\r\n";
        }

        private static string Store(string number, string text)
        {
            lock (s_store)
            {
                for (int index = 1; index <= StoreSize; index++)
                {
                    if (!s_store.ContainsKey(index))
                    {
                        s_store[index] = new string[] { number, text };
                        return "\r\n+CMGW: " + index + "\r\n\r\nOK\r\n";
                    }
                }
            }
            return "\r\n+CMS ERROR: 322\r\n";
        }

        private static string Answer(string upper, string command)
        {
            lock (s_store)
            {
                if (upper == "AT" || upper == "ATZ" || upper == "ATH" || upper.StartsWith("AT+CMGF=") || upper.StartsWith("AT+CSCS="))
                    return "\r\nOK\r\n";
                if (upper == "ATI")
                    return "\r\nModem stand-in\r\n\r\nOK\r\n";
                if (upper.StartsWith("ATD"))
                    return "\r\nNO CARRIER\r\n";
                if (upper.StartsWith("AT+CPMS"))
                {
                    string count = s_store.Count + "," + StoreSize;
                    return upper.StartsWith("AT+CPMS?") ? "\r\n+CPMS: \"SM\"," + count + ",\"SM\"," + count + ",\"SM\"," + count + "\r\n\r\nOK\r\n"
                        : "\r\n+CPMS: " + count + "," + count + "," + count + "\r\n\r\nOK\r\n";
                }
                int index;
                if (upper.StartsWith("AT+CMGR=") && int.TryParse(command.Substring(8), out index))
                {
                    string[] message;
                    if (!s_store.TryGetValue(index, out message))
                        return "\r\n+CMS ERROR: 321\r\n";
                    return "\r\n+CMGR: \"STO UNSENT\",\"" + message[0] + "\",\r\n" + message[1] + "\r\n\r\nOK\r\n";
                }
                if (upper.StartsWith("AT+CMGD=") && int.TryParse(command.Substring(8), out index))
                    return s_store.Remove(index) ? "\r\nOK\r\n" : "\r\n+CMS ERROR: 321\r\n";
            }
            // Any command not matched above gets ERROR, where a real phone accepts many more.
            return "\r\nERROR\r\n";
        }
    }
}
