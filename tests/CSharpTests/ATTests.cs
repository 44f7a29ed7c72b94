using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Privitix.Protocols.AT;
using Privitix.Protocols.SMS;
using Xunit;

namespace CSharpTests
{
    /// <summary>ATTransporter against the modem stand-in, run in this process.</summary>
    public class ATTests
    {
        private const int ModemPort = 27017;
        /// <summary>
        /// Static so the listener starts once for the whole class. xUnit builds a new instance for
        /// each test, and a second Start on the same port would fail.
        /// </summary>
        private static readonly bool s_modemStarted = StartModem();

        private static bool StartModem()
        {
            Modem.Program.Start(ModemPort);
            return true;
        }

        private static ATTransporter Connected()
        {
            // Reading the field forces the static initializer to have run, so the modem is
            // listening before the client connects.
            Assert.True(s_modemStarted);
            ATTransporter transporter = new ATTransporter();
            transporter.Connect(new TcpClient("127.0.0.1", ModemPort).GetStream());
            return transporter;
        }

        [Fact]
        public void AMessageIsStoredAndReadBackWaitedForAndThroughEvents()
        {
            ATTransporter transporter = Connected();
            // Writing a message is expected to stop at the modem's text prompt, not at an OK. The
            // text then goes in the next call, ended by Ctrl-Z (char 26).
            Assert.EndsWith("> ", string.Concat(transporter.ExecuteAT("AT+CMGW=\"+15551234\"")) + " ");
            string stored = string.Concat(transporter.ExecuteAT(" Gas 503 ppm" + (char)26));
            // The stored index is taken after "+CMGW: " up to the next carriage return. For
            // example, "+CMGW: 3\r\n\r\nOK\r\n" gives 3.
            int index = int.Parse(stored.Substring(stored.IndexOf("+CMGW: ") + 7).Split('\r')[0]);

            string[] reply = null;
            ManualResetEvent done = new ManualResetEvent(false);
            // The asynchronous reply arrives only through this event. The wait handle lets the
            // test block for at most five seconds instead of polling.
            transporter.ExecuteATCompleted += delegate (object s, ATEventArgs e) { reply = e.ResultArray; done.Set(); };
            transporter.ExecuteATAsync("AT+CMGR=" + index);
            Assert.True(done.WaitOne(5000));
            Assert.Contains("Gas 503 ppm\r\n\r\nOK\r\n", string.Concat(reply));
            // Reading an index that holds nothing gives the modem's error line as an ordinary
            // reply, not an exception.
            Assert.EndsWith("+CMS ERROR: 321\r\n", string.Concat(transporter.ExecuteAT("AT+CMGR=99")));
        }

        [Fact]
        public void CommandsFindTheirEntryAndEndOnTheirTriggerAfterTheEcho()
        {
            // Here "n" stands for the digits and "*" for the rest. Matching ignores case, so
            // "atdt5551234" fits, while "ATDTX" fails because X is not a digit.
            ATCommand dial = new ATCommand { CommandString = new string[] { "ATDTn*" } };
            Assert.True(dial.Compare("atdt5551234\r"));
            Assert.False(dial.Compare("ATDTX\r"));
            Assert.True(new ATCommand { CommandString = new string[] { "AT+CMGS" } }.Compare("AT+CMGS=\"1\"\r"));

            ATCommand plain = new ATCommand();
            // The echo itself contains "OK\r\n" inside quotes. A reply that is only the echo must
            // not count as finished; the OK after the echo does.
            Assert.False(plain.CheckExpectedReturn("AT+CSCA=\"OK\r\n", "AT+CSCA=\"OK\r\n\"\r"));
            Assert.True(plain.CheckExpectedReturn("AT+CSCA=\"OK\r\n\"\r\r\nOK\r\n", "AT+CSCA=\"OK\r\n\"\r"));
            // A final ERROR ends the reply even when no echo came first.
            Assert.True(plain.CheckExpectedReturn("\r\nERROR\r\n", "AT\r"));
            // With ">" as a trigger word, the prompt ends the reply without any OK.
            Assert.True(new ATCommand { TriggerWords = new string[] { ">" } }.CheckExpectedReturn("AT+CMGS=\"1\"\r\r\n> ", "AT+CMGS=\"1\"\r"));
        }

        [Fact]
        public void ASilentDeviceTimesOutWithThePartialReplyAndAClosedOneEndsTheRead()
        {
            ATTransporter transporter = Connected();
            // This leaves the modem waiting for message text, so the next command gets no final
            // result.
            transporter.ExecuteAT("AT+CMGS=\"+1555\"");
            ATException timeout = Assert.Throws<ATException>(delegate { transporter.ExecuteAT("no end"); });
            // The timeout carries the partial reply in its message, which here holds the echoed
            // "no end".
            Assert.Equal(ATErrorCodeType.ReadTimeout, timeout.ErrorCode);
            Assert.Contains("no end", timeout.Message);

            // Port 0 gives a free port. Accepting and closing at once makes the transporter's
            // first read hit end of stream, which is expected as SystemException rather than a
            // timeout.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            TcpClient client = new TcpClient("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
            listener.AcceptTcpClient().Close();
            ATTransporter closed = new ATTransporter();
            closed.Connect(client.GetStream());
            Assert.Equal(ATErrorCodeType.SystemException, Assert.Throws<ATException>(delegate { closed.ExecuteAT("AT"); }).ErrorCode);
            listener.Stop();
        }

        [Fact]
        public void ACancelledCommandGivesNoReplyAndASecondCallLeavesTheFirstRunning()
        {
            ATTransporter transporter = Connected();
            // The modem is again left in text entry, so "waiting" never completes and stays
            // running on its thread.
            transporter.ExecuteAT("AT+CMGS=\"+1555\"");
            // Starts as a non-null marker, so a null result proves ExecuteAT returned and gave
            // null.
            string[] reply = new string[] { "unset" };
            Thread running = new Thread(delegate () { reply = transporter.ExecuteAT("waiting"); });
            running.Start();
            // Gives the thread time to start its command before the refused calls below.
            Thread.Sleep(300);
            Assert.Equal(ATErrorCodeType.NotCompleted, Assert.Throws<ATException>(delegate { transporter.ExecuteAT("AT"); }).ErrorCode);
            // A second refusal shows the first refusal did not end or disturb the running command.
            Assert.Equal(ATErrorCodeType.NotCompleted, Assert.Throws<ATException>(delegate { transporter.ExecuteAT("AT"); }).ErrorCode);
            transporter.Cancel();
            running.Join();
            Assert.Null(reply);
        }

        /// <summary>A stream whose writes fail, as a link that has dropped.</summary>
        private class DroppedStream : System.IO.MemoryStream
        {
            public override void Write(byte[] buffer, int offset, int count)
            {
                throw new System.IO.IOException("link dropped");
            }
        }

        [Fact]
        public void ARefusedCallOrAnIdleCancelLeavesTheNextCommandItsWholeReply()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            TcpClient client = new TcpClient("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
            using (TcpClient device = listener.AcceptTcpClient())
            {
                ATTransporter transporter = new ATTransporter();
                transporter.Connect(client.GetStream());
                // Cancel with no command running must not affect the next command.
                transporter.Cancel();
                string[] reply = null;
                Thread running = new Thread(delegate () { reply = transporter.ExecuteAT("AT+CPMS?"); });
                running.Start();
                byte[] part = System.Text.Encoding.ASCII.GetBytes("AT+CPMS?\r\r\n+CPMS: 1,10\r\n");
                device.GetStream().Write(part, 0, part.Length);
                // Waits until the partial reply has been read before the refused call, to show
                // those bytes stay with the first command.
                Thread.Sleep(500);
                Assert.Equal(ATErrorCodeType.NotCompleted, Assert.Throws<ATException>(delegate { transporter.ExecuteAT("AT"); }).ErrorCode);
                device.GetStream().Write(System.Text.Encoding.ASCII.GetBytes("OK\r\n"), 0, 4);
                running.Join();
                // The whole reply, including bytes read before the refused call, goes to the first
                // command.
                Assert.Equal("AT+CPMS?\r\r\n+CPMS: 1,10\r\nOK\r\n", string.Concat(reply));
            }
            listener.Stop();

            // A write that fails on the worker thread is reported, and the next command is taken.
            ATTransporter dropped = new ATTransporter();
            dropped.Connect(new DroppedStream());
            ManualResetEvent failed = new ManualResetEvent(false);
            dropped.ExecuteATError += delegate (object s, ATEventArgs e) { failed.Set(); };
            dropped.ExecuteATAsync("AT");
            Assert.True(failed.WaitOne(5000));
            // Reset so that the second wait can succeed only from a second error. That error shows
            // the first failure did not leave the transporter busy.
            failed.Reset();
            dropped.ExecuteATAsync("AT");
            Assert.True(failed.WaitOne(5000));
        }

        [Fact]
        public void MessagesConvertToTheGsmAlphabetAndBackAndKeepTheirDates()
        {
            SMSMessage message = new SMSMessage("Ω¡Π@ Hà", new PhoneNumber("+15551234"));
            message.ConvMessageToSMS_ASCII();
            // Expected GSM alphabet codes for each character in turn: Ω→0x15, ¡→0x40, Π→0x16, @→0,
            // space and H unchanged, à→0x7F.
            Assert.Equal(new string(new char[] { (char)0x15, (char)0x40, (char)0x16, (char)0, ' ', 'H', (char)0x7F }), message.TextMessage);
            message.ConvMessageTo8bitASCII();
            Assert.Equal("Ω¡Π@ Hà", message.TextMessage);

            message.Date = new DateTime(2026, 12, 15);
            Assert.Equal(2026, message.Date.Year);
            message.Date = new DateTime(5, 1, 1);
            // A year given as 5 is expected back as 2005, while a full year such as 2026 is kept.
            Assert.Equal(2005, message.Date.Year);
            // Text over 160 characters is cut to 160; here 200 x's become 160.
            Assert.Equal(160, new SMSMessage(new string('x', 200), new PhoneNumber("5551234")).TextMessage.Length);
            // A number with a hyphen is refused with InvalidNumber at construction.
            Assert.Equal(ErrorCodeType.InvalidNumber, Assert.Throws<SMSException>(delegate { new PhoneNumber("555-1234"); }).ErrorCode);
        }
    }
}
