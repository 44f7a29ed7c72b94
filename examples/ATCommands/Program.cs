// Example of Privitix AT and SMS (005): ATTransporter on a stream, the modem stand-in's socket
// (host:port) or a serial device, and AT commands typed one a line:
//   <AT command>            sent and waited for; the reply is printed
//   async <AT command>      sent; the reply comes through the events
//   text <message>          the text of a message after the "> " prompt, ended with Ctrl-Z
//   cancel                  cancels the running command
//   connect                 connects again (a timeout closes the stream)
//   sms <number> <text>     converts a text to an SMS message and shows it
//   quit
//   mono ATCommandsExample.exe <host:port> | --serial <device>
using System;
using System.IO;
using System.IO.Ports;
using System.Net.Sockets;
using System.Threading;
using Privitix.Protocols.AT;
using Privitix.Protocols.SMS;

namespace ATCommandsExample
{
    public static class Program
    {
        private static string[] s_args;

        public static int Main(string[] args)
        {
            if (args.Length < 1 || (args[0] == "--serial" && args.Length < 2))
            {
                Console.Error.WriteLine("usage: ATCommandsExample.exe <host:port> | --serial <device>");
                return 2;
            }
            s_args = args;
            ATTransporter transporter = new ATTransporter();
            transporter.ExecuteATLineCompleted += delegate (object s, ATEventArgs e) { Console.WriteLine("event: part " + Show(e.Result)); };
            transporter.ExecuteATCompleted += delegate (object s, ATEventArgs e) { Console.WriteLine("event: completed " + Show(e.Result)); };
            transporter.ExecuteATError += delegate (object s, ATEventArgs e) { Console.WriteLine("event: error " + e.Result); };
            transporter.Connect(Open());
            string line;
            Thread running = null;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
            {
                line = line.Trim();
                if (line.Length == 0)
                    continue;
                // A command waited for runs on a thread of its own, so that a "cancel" typed
                // meanwhile is taken; any other line waits for it first.
                if (line != "cancel" && running != null)
                    running.Join();
                try
                {
                    if (line.StartsWith("async "))
                    {
                        transporter.ExecuteATAsync(line.Substring(6));
                        Console.WriteLine("sent");
                    }
                    else if (line == "cancel")
                    {
                        transporter.Cancel();
                        Console.WriteLine("cancelled");
                    }
                    else if (line == "connect")
                    {
                        transporter.Connect(Open());
                        Console.WriteLine("connected");
                    }
                    else if (line.StartsWith("sms "))
                    {
                        string[] w = line.Split(new char[] { ' ' }, 3);
                        SMSMessage message = new SMSMessage(w.Length > 2 ? w[2] : "", new PhoneNumber(w[1]));
                        Console.WriteLine("SMS to " + message.Number + ", " + message.TextMessage.Length + " characters: " + message.TextMessage);
                    }
                    else
                    {
                        string command = line.StartsWith("text ") ? line.Substring(5) + (char)26 : line;
                        running = new Thread(delegate ()
                        {
                            try
                            {
                                string[] reply = transporter.ExecuteAT(command);
                                Console.WriteLine(reply == null ? "no reply (cancelled)" : "reply " + Show(string.Concat(reply)));
                            }
                            catch (Exception e)
                            {
                                Report(e);
                            }
                        });
                        running.Start();
                    }
                }
                catch (Exception e)
                {
                    Report(e);
                }
            }
            if (running != null)
                running.Join();
            return 0;
        }

        private static void Report(Exception e)
        {
            ATException at = e as ATException;
            Console.WriteLine(at != null ? "ATException " + at.ErrorCode + ": " + at.Message : "error: " + e.GetType().Name + ": " + e.Message);
        }

        private static Stream Open()
        {
            if (s_args[0] == "--serial")
            {
                SerialPort port = new SerialPort(s_args[1], 115200);
                port.Open();
                return port.BaseStream;
            }
            string[] address = s_args[0].Split(':');
            return new TcpClient(address[0], int.Parse(address[1])).GetStream();
        }

        private static string Show(string text)
        {
            return text.Replace("\r", "\\r").Replace("\n", "\\n").Replace(((char)26).ToString(), "^Z");
        }
    }
}
