// Example of Privitix OBEX (006). Typed commands, one a line:
//   serve <folder>                 serves a folder for file transfer and object push; the
//                                  BlueTools stand-in prints the two ports
//   connect <port>                 connects the client to a server on 127.0.0.1
//   ls   cd <folder|..>   mkdir <folder>   rm <name>
//   put <local file> [remote name]   get <remote name> [local file]
//   push <port> <local file> [remote name]   object push to a server
//   async <ls|cd|mkdir|rm|put|get> ...      the same through the asynchronous calls and events
//   disconnect   quit
using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Privitix.Protocols.Obex;
using Privitix.Protocols.Obex.FTPClient;
using Privitix.Protocols.Obex.ObjectPush;
using Privitix.Protocols.Obex.OBEXService;

namespace ObexExample
{
    public static class Program
    {
        /// <summary>
        /// The one file-browsing client, replaced by each connect. It stays null until the first
        /// connect, so ls, cd, mkdir, rm, put, get or disconnect before then throws, and Main
        /// prints the error.
        /// </summary>
        private static FileBrowser s_client;

        /// <summary>
        /// Handles one command per input line until end of input or quit. Each exception is printed
        /// and the loop goes on, so a bad or incomplete command never ends the program.
        /// </summary>
        public static void Main()
        {
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
            {
                string[] w = line.Trim().Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (w.Length == 0)
                    continue;
                try
                {
                    Console.WriteLine(Run(w));
                }
                catch (ObexException e)
                {
                    Console.WriteLine("ObexException " + e.ErrorCode + ": " + e.Message);
                }
                catch (Exception e)
                {
                    Console.WriteLine("error: " + e.GetType().Name + ": " + e.Message);
                }
            }
            if (s_client != null && s_client.Connected)
                s_client.Disconnect();
        }

        private static string Run(string[] w)
        {
            // A leading async word is stripped so one switch handles both forms. Reset clears a
            // signal left by an earlier end event, which would otherwise let Wait return at once.
            // A bare async leaves an empty array, and w[0] then throws.
            bool async = w[0] == "async";
            if (async)
            {
                s_ended.Reset();
                string[] rest = new string[w.Length - 1];
                Array.Copy(w, 1, rest, 0, rest.Length);
                w = rest;
            }
            switch (w[0])
            {
                case "serve":
                    // A relative folder resolves against the current directory. The last segment
                    // of the full path becomes the served folder's name, and both services share
                    // that folder.
                    string root = Path.GetFullPath(w[1]);
                    new ObexService(ObexServiceType.ObexFTP, "Example", "Example folder", new ObexFolder(Path.GetFileName(root), root)).Start();
                    new ObexService(ObexServiceType.ObexObjectPush, "Example", "Example inbox", new ObexFolder(Path.GetFileName(root), root)).Start();
                    return "serving " + root;
                case "connect":
                    // Handlers are attached before Connect so that events raised while connecting
                    // are printed as well.
                    s_client = new FileBrowser();
                    s_client.Timeout = 10000;
                    Subscribe(s_client);
                    s_client.Connect(new TcpClient("127.0.0.1", int.Parse(w[1])).GetStream());
                    return "connected: " + s_client.Connected;
                case "ls":
                    if (async)
                    {
                        s_client.GetPathAsync();
                        Wait();
                        return Listing();
                    }
                    s_client.GetPath();
                    return Listing();
                case "cd":
                    if (async) s_client.SetPathAsync(w[1]); else s_client.SetPath(w[1]);
                    return async ? Wait() : "changed to " + w[1];
                case "mkdir":
                    if (async) s_client.CreateDirectoryAsync(w[1]); else s_client.CreateDirectory(w[1]);
                    return async ? Wait() : "made " + w[1];
                case "rm":
                    if (async) s_client.DeleteAsync(w[1]); else s_client.Delete(w[1]);
                    return async ? Wait() : "deleted " + w[1];
                case "put":
                    // Because Wait runs inside the using block, the local stream stays open during
                    // an asynchronous transfer until its end event or the timeout.
                    using (FileStream input = File.OpenRead(w[1]))
                    {
                        // Without a remote name, the local file's name without its folder is used:
                        // put C:\tmp\a.txt sends a.txt.
                        string remote = w.Length > 2 ? w[2] : Path.GetFileName(w[1]);
                        if (async) s_client.PutFileAsync(input, remote); else s_client.PutFile(input, remote);
                        return async ? Wait() : "put " + remote + " (" + input.Length + " bytes)";
                    }
                case "get":
                    // The local file defaults to the remote name in the current directory and is
                    // created or emptied before the transfer. Its Length is read afterwards, after
                    // Wait in the async form.
                    using (FileStream output = File.Create(w.Length > 2 ? w[2] : w[1]))
                    {
                        if (async) s_client.GetFileAsync(output, w[1]); else s_client.GetFile(output, w[1]);
                        string result = async ? Wait() : "got " + w[1];
                        return result + " (" + output.Length + " bytes)";
                    }
                case "push":
                    // Object push opens its own connection to the given port and needs no connect.
                    // The file and the connection are closed when PushFile returns.
                    ObexObjectPush push = new ObexObjectPush(10000);
                    using (FileStream input = File.OpenRead(w[2]))
                    using (TcpClient connection = new TcpClient("127.0.0.1", int.Parse(w[1])))
                    {
                        push.PushFile(input, w.Length > 3 ? w[3] : Path.GetFileName(w[2]), connection.GetStream());
                        return "pushed " + w[2];
                    }
                case "disconnect":
                    s_client.Disconnect();
                    return "connected: " + s_client.Connected;
            }
            return "unknown command";
        }

        /// <summary>
        /// Set by the event handler and consumed by Wait. Because it is auto-reset, each signal
        /// releases one wait.
        /// </summary>
        private static readonly AutoResetEvent s_ended = new AutoResetEvent(false);

        private static void Subscribe(FileBrowser client)
        {
            // A single handler prints every event, adding position/size for copy events and the
            // Error value and message for error events. Only events whose name ends in End, or
            // Error, release Wait.
            ObexEventHandler print = delegate (object s, ObexEventArgs e)
            {
                ObexCopyEventArgs copy = e as ObexCopyEventArgs;
                ObexErrorEventArgs error = e as ObexErrorEventArgs;
                Console.WriteLine("event: " + e.Event + (copy != null ? " " + copy.Position + "/" + copy.Size : "")
                    + (error != null ? " " + error.Error + " " + error.Message : ""));
                if (e.Event.ToString().EndsWith("End") || e.Event == EventType.Error)
                    s_ended.Set();
            };
            client.ConnectEnd += print;
            client.DisconnectEnd += print;
            client.PutFileBegin += print;
            client.PutFileProgress += print;
            client.PutFileEnd += print;
            client.GetFileBegin += print;
            client.GetFileProgress += print;
            client.GetFileEnd += print;
            client.CreateDirectoryEnd += print;
            client.DeleteEnd += print;
            client.SetPathEnd += print;
            client.GetPathEnd += print;
            client.Error += print;
        }

        private static string Wait()
        {
            // Gives up after 20 seconds. A signal that arrives later stays set until the next
            // async command resets it.
            return s_ended.WaitOne(20000) ? "done" : "no end event";
        }

        private static string Listing()
        {
            string text = "";
            // The loop runs over an array copy of Items. Folders are shown in brackets and files
            // with their size, such as "  [docs]" and "  a.txt 120". An empty listing gives an
            // empty string.
            foreach (FileFolder item in s_client.Items.ToArray())
                text += (item.IsFolder ? "  [" + item.Name + "]" : "  " + item.Name + " " + item.FileSize) + "\n";
            return text.TrimEnd('\n');
        }
    }
}
