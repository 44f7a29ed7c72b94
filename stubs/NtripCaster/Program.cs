// Stand-in for an NTRIP caster, the server of GNSS corrections the receiver connects to for RTK.
// It listens on 127.0.0.1 at the given port: "GET /" answers the source table of the given mount
// points; "GET /<mount>" with the given user and password answers "ICY 200 OK" and then sends a
// correction message a second (plain text here, not RTCM); other credentials get 401, an unknown
// mount 404.
//   mono NtripCaster.exe <port> <mount[,mount...]> <user:password>
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace NtripCaster
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: NtripCaster.exe <port> <mount[,mount...]> <user:password>");
                return 2;
            }
            Start(int.Parse(args[0]), args[1].Split(','), args[2]);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        public static void Start(int port, string[] mounts, string credentials)
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("NTRIP caster on 127.0.0.1:" + port);
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(() => Serve(client, mounts, credentials)) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
        }

        private static void Serve(TcpClient client, string[] mounts, string credentials)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    StreamReader reader = new StreamReader(stream, Encoding.ASCII);
                    string request = reader.ReadLine() ?? "";
                    string authorization = "";
                    string line;
                    while (!string.IsNullOrEmpty(line = reader.ReadLine()))
                    {
                        if (line.StartsWith("Authorization: Basic "))
                            authorization = Encoding.ASCII.GetString(Convert.FromBase64String(line.Substring(21).Trim()));
                    }
                    string[] parts = request.Split(' ');
                    string path = parts.Length > 1 ? parts[1].TrimStart('/') : "";
                    Console.WriteLine("request " + request);
                    if (path.Length == 0 || Array.IndexOf(mounts, path) < 0)
                    {
                        // The source table follows the status line directly, with no header lines
                        // such as Content-Type or Content-Length and no blank line before the
                        // table, all of which a real NTRIP 1 caster sends.
                        StringBuilder table = new StringBuilder(path.Length == 0 ? "SOURCETABLE 200 OK\r\n" : "HTTP/1.0 404 Not Found\r\n");
                        foreach (string mount in mounts)
                            table.Append("STR;" + mount + ";" + mount + ";RTCM 3;;2;GPS;SNIP;XXX;0.00;0.00;1;0;stand-in;none;B;N;0;\r\n");
                        table.Append("ENDSOURCETABLE\r\n");
                        Write(stream, table.ToString());
                        return;
                    }
                    if (authorization != credentials)
                    {
                        Write(stream, "HTTP/1.0 401 Unauthorized\r\n\r\n");
                        return;
                    }
                    Write(stream, "ICY 200 OK\r\n\r\n");
                    while (true)
                    {
                        Write(stream, "correction " + path + " " + DateTime.UtcNow.ToString("HH:mm:ss") + "\r\n");
                        Thread.Sleep(1000);
                    }
                }
                catch (Exception)
                {
                    Console.WriteLine("connection closed");
                }
            }
        }

        private static void Write(NetworkStream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
