/*
 * Sends OBEX messages and drives the FileBrowser and object push clients against two ObexService
 * servers started in this process, one for file transfer and one for object push. The static
 * s_root initialiser runs Serve once, before the tests use the class. Serve recreates the served
 * folder, writes the device list that maps each service to a local TCP port, and points
 * BLUETOOTH_DEVICES_FILE at it only while the services start. Each test connects over TCP to those
 * ports and checks the result in the served folder on disk.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Privitix.Protocols.Obex;
using Privitix.Protocols.Obex.FTPClient;
using Privitix.Protocols.Obex.OBEXService;
using Privitix.Protocols.Obex.ObjectPush;
using Xunit;

namespace CSharpTests
{
    /// <summary>The OBEX client against the OBEX server, both here, over the BlueTools stand-in.</summary>
    public class ObexTests
    {
        /// <summary>
        /// Both ports must match the device list that Serve writes.
        /// </summary>
        private const int FtpPort = 27111;
        private const int PushPort = 27112;
        private static readonly string s_root = Serve();

        private static string Serve()
        {
            // Emptied and rebuilt on each run, with the docs folder and readme.txt that the
            // listing test expects.
            string root = Path.GetFullPath("obex-served");
            if (Directory.Exists(root))
                Directory.Delete(root, true);
            Directory.CreateDirectory(Path.Combine(root, "docs"));
            File.WriteAllText(Path.Combine(root, "readme.txt"), "served text");
            // One line per service: address, port, service name and display name; the servers read
            // their ports from it while starting.
            File.WriteAllText("obex-devices.txt", "001122334455 " + FtpPort + " OBEXFileTransfer Test\n001122334456 " + PushPort + " OBEXObjectPush Test\n");
            // The previous value is kept and restored after both services have started.
            string devices = Environment.GetEnvironmentVariable("BLUETOOTH_DEVICES_FILE");
            Environment.SetEnvironmentVariable("BLUETOOTH_DEVICES_FILE", Path.GetFullPath("obex-devices.txt"));
            new ObexService(ObexServiceType.ObexFTP, "Test", "Test folder", new ObexFolder("obex-served", root)).Start();
            new ObexService(ObexServiceType.ObexObjectPush, "Test", "Test inbox", new ObexFolder("obex-served", root)).Start();
            Environment.SetEnvironmentVariable("BLUETOOTH_DEVICES_FILE", devices);
            return root;
        }

        private static FileBrowser Connected()
        {
            FileBrowser client = new FileBrowser();
            client.Timeout = 10000;
            client.Connect(new TcpClient("127.0.0.1", FtpPort).GetStream());
            Assert.True(client.Connected);
            return client;
        }

        private static string Names(FileBrowser client)
        {
            // GetPath refreshes Items; folders are bracketed and each name is followed by a space,
            // giving "[docs] readme.txt ".
            client.GetPath();
            StringBuilder names = new StringBuilder();
            foreach (FileFolder item in client.Items.ToArray())
                names.Append(item.IsFolder ? "[" + item.Name + "]" : item.Name).Append(' ');
            return names.ToString();
        }

        [Fact]
        public void MessagesKeepTheirFieldsAndHeadersThroughTheWire()
        {
            ObexMsg connect = new ObexMsg(StatusCode.Connect);
            connect.AddHeader(Header.OBEXVERSION, new byte[] { 0x10 });
            connect.AddHeader(Header.FLAGS, new byte[] { 0x00 });
            connect.AddHeader(Header.MAXBUF, new byte[] { 0x20, 0x00 });
            connect.AddHeader(Header.TARGET, new byte[] { 0x00, 0x05, 0xAB, 0xCD });
            byte[] bytes = connect.GetBytes();
            // 0x80 is the connect opcode and 0x000C the total length of 12 bytes. Then come
            // version 0x10, flags 0x00 and maximum size 0x2000. Last is target header 0x46 with
            // length 0x0005: three header bytes plus AB CD.
            Assert.Equal(new byte[] { 0x80, 0x00, 0x0C, 0x10, 0x00, 0x20, 0x00, 0x46, 0x00, 0x05, 0xAB, 0xCD }, bytes);
            ObexMsg parsed = new ObexMsg(new MemoryStream(bytes), -1);
            Assert.Equal(new byte[] { 0x20, 0x00 }, parsed.GetHeader(Header.MAXBUF));
            Assert.Equal(new byte[] { 0xAB, 0xCD }, parsed.GetHeader(Header.TARGET));
            // A header the connect does not keep, here a connection id, is stepped over.
            byte[] withConnectionId = { 0x80, 0x00, 0x11, 0x10, 0x00, 0x20, 0x00, 0xCB, 0x00, 0x00, 0x00, 0x01, 0x46, 0x00, 0x05, 0xAB, 0xCD };
            Assert.Equal(new byte[] { 0xAB, 0xCD }, new ObexMsg(new MemoryStream(withConnectionId), -1).GetHeader(Header.TARGET));

            ObexMsg put = new ObexMsg(StatusCode.Delete);
            put.AddHeader(Header.NAME, Encoding.BigEndianUnicode.GetBytes("a.txt\0"));
            put.AddHeader(Header.BODY, new byte[] { 1, 2, 3 });
            ObexMsg back = new ObexMsg(new MemoryStream(put.GetBytes()), -1);
            Assert.Equal(StatusCode.Delete, back.StatusCode);
            Assert.Equal(new byte[] { 1, 2, 3 }, back.GetHeader(Header.BODY));
            // A response code followed by only one of its two length bytes ends the stream early.
            Assert.Throws<EndOfStreamException>(delegate { new ObexMsg(new MemoryStream(new byte[] { 0xA0, 0x00 }), -1); });
            // The connect response's version and flags are read as one short, low byte first.
            Assert.Equal(unchecked((short)0x9010), new BigEndianBinaryReader(new MemoryStream(new byte[] { 0x10, 0x90 }), -1).ReadInt());
        }

        [Fact]
        public void TheClientChangesAndReadsTheServedFolder()
        {
            FileBrowser client = Connected();
            Assert.Contains("[docs] readme.txt", Names(client));
            // A 10000-byte put must arrive whole on disk.
            client.PutFile(new MemoryStream(new byte[10000]), "big.bin");
            Assert.Equal(10000, new FileInfo(Path.Combine(s_root, "big.bin")).Length);
            MemoryStream copy = new MemoryStream();
            client.GetFile(copy, "readme.txt");
            Assert.Equal("served text", Encoding.UTF8.GetString(copy.ToArray()));

            client.CreateDirectory("made");
            Assert.True(Directory.Exists(Path.Combine(s_root, "made")));
            client.SetPath("docs");
            client.PutFile(new MemoryStream(Encoding.UTF8.GetBytes("inner")), "inner.txt");
            // Lists the docs folder, which now holds only inner.txt.
            Assert.Equal("inner.txt ", Names(client));
            // Moves back to the root before deleting big.bin there.
            client.SetPath("..");
            client.Delete("big.bin");
            Assert.False(File.Exists(Path.Combine(s_root, "big.bin")));
            client.Disconnect();
            Assert.False(client.Connected);

            // The push service serves the same folder, so the pushed card lands in the root.
            using (TcpClient connection = new TcpClient("127.0.0.1", PushPort))
                new ObexObjectPush(10000).PushFile(new MemoryStream(Encoding.UTF8.GetBytes("card")), "pushed.vcf", connection.GetStream());
            Assert.Equal("card", File.ReadAllText(Path.Combine(s_root, "pushed.vcf")));
        }

        [Fact]
        public void AsynchronousCallsEndWithTheirEvents()
        {
            FileBrowser client = Connected();
            ManualResetEvent ended = new ManualResetEvent(false);
            long size = 0;
            // The end event carries an ObexCopyEventArgs with the byte count; the test waits up to
            // 10 seconds for the event to signal.
            client.PutFileEnd += delegate (object s, ObexEventArgs e) { size = ((ObexCopyEventArgs)e).Size; ended.Set(); };
            client.PutFileAsync(new MemoryStream(new byte[5000]), "async.bin");
            Assert.True(ended.WaitOne(10000));
            Assert.Equal(5000, size);
            Assert.Equal(5000, new FileInfo(Path.Combine(s_root, "async.bin")).Length);
            client.Disconnect();
        }

        [Fact]
        public void AMissingFileIsNotFoundAndAboveTheRootIsForbidden()
        {
            FileBrowser client = Connected();
            Assert.Equal(ErrorCode.NotFound, Assert.Throws<ObexException>(delegate { client.GetFile(new MemoryStream(), "missing.txt"); }).ErrorCode);
            // The client is at the served root, so moving above it is refused as Forbidden.
            Assert.Equal(ErrorCode.Forbidden, Assert.Throws<ObexException>(delegate { client.SetPath(".."); }).ErrorCode);
            client.Disconnect();
        }
    }
}
