/*
 * Drives a probe-reading instrument over a NetworkStream, using frames made of STX, a two-byte
 * length, a payload and ETX. Connect_no_serial_port logs in with a SID kept in the registry. After
 * that, each command goes through ProcessCommand, which takes the link, drains stale bytes, sends
 * through SendMsg_no_serial_port and reads one reply frame into m_sResponse through
 * GetMsg_no_serial_port. Readings reach the shared reading struct in one of two ways: by polling
 * GetProbeReading1000, or by streaming bytes through the state machine in sp_DataReceived into the
 * basic or enhanced parser chosen by m_iType. GetInstrumentRead then scales the raw value, tracks
 * the peak and refreshes the link when values stall. A timer sends a heartbeat every 15 seconds
 * after login, and Disconnect or ResetWDA logs out and closes the stream.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Threading;
using Microsoft.WindowsMobile.Status;
using static SiteFID_Monitor.FIDEngine;
using System.IO;

namespace SiteFID_Monitor
{
    /// <summary>
    /// State lives in instance fields shared by callers and the heartbeat timer thread. Both of
    /// them write m_sResponse and m_nLastError through ProcessCommand.
    /// </summary>
    public class WDA
    {
        #region Members

        /// <summary>
        /// Highest value GetInstrumentRead has returned since StartNewReadings set it to 0.
        /// Negative readings never raise it.
        /// </summary>
        public double PeakRead
        {
            get { return peakRead; }
            set { peakRead = value; }
        }
        public double StableReading
        {
            get { return stableReading; }
            set { stableReading = value; }
        }
        /// <summary>
        /// Set by StartNewReadings. GetReading measures elapsed time from the StartTime of
        /// WDA_ConnectionManager.CWDA, so this value drives refreshes only when CWDA is this
        /// object.
        /// </summary>
        public DateTime StartTime
        {
            get { return startTime; }
            set { startTime = value; }
        }
        public DateTime StopTime
        {
            get { return stopTime; }
            set { stopTime = value; }
        }
        public int ResponseTime
        {
            get { return responseTime; }
            set { responseTime = value; }
        }
        #region Private Members

        /// <summary>
        /// Last decoded reading. GetProbeReading1000 fills it from a polled reply, and the stream
        /// parsers fill it from pushed frames. Divider fields are indexes 0 to 3 into the 1, 10,
        /// 100, 1000 table in GetInstrumentRead. The FID and PID fields hold masked bits, so any
        /// nonzero value means the flag is set.
        /// </summary>
        public struct ProbeReadingType
        {
            public int m_bValid;
            /// <summary>
            /// A double, so the stream parsers can store the -999 and double.MinValue markers
            /// alongside real values.
            /// </summary>
            public double m_nInstReading;
            public int m_nInstReadingDivider;
            public int m_nInstReadingType;
            public int m_bInstFID;
            public int m_bInstPID;
            public int m_nPeakReading;
            public int m_nPeakReadingDivider;
            public int m_nPeakReadingType;
            public int m_bPeakFID;
            public int m_bPeakPID;
            public int m_nBarGraphPercent;
        };

        // Setup control parameters
        protected uint MINCHAR = 0x80;
        protected uint MAXCHAR = 0x7F;
        protected uint MINSHORT = 0x8000;
        protected uint MAXSHORT = 0x7FFF;
        protected uint MINLONG = 0x80000000;
        protected uint MAXLONG = 0x7FFFFFFF;
        protected uint MAXBYTE = 0xFF;
        protected uint MAXWORD = 0xFFFF;
        protected uint MAXDWORD = 0xFFFFFFFF;

        protected int INVALID_HANDLE_VALUE = 0;
        /// <summary>
        /// StartTimer uses both values: the first heartbeat comes 15 s after login and then one
        /// every 15 s.
        /// </summary>
        protected int POLLTIME = (15 * 1000);
        protected int DUETIME = (15 * 1000);
        protected int MAX_NAME = 248;
        protected int MAX_BA = 20;
        protected int DEFAULT_COMM_TIMEOUT = (5 * 1000);
        protected int LOGIN_KEY_LENGTH = 4;
        /// <summary>
        /// Multiplier applied to the two stored SID numbers in GetSid and to each SID byte in the
        /// second half of the login command.
        /// </summary>
        protected int PRIME = 97544947;
        protected int INACTIVITY_TRIGGER = 5;
        protected int INACTIVITY_CHECK = 1000;

        protected int m_nInactivityTrigger;
        protected DateTime m_tLastActivity;

        protected int m_hCommPort = 0;

        protected int m_nTimeout;

        protected int VALID_HANDLE_VALUE = 1;


        /// <summary>
        /// Chooses the parser that sp_DataReceived hands a finished frame to. Only
        /// SendSetBasicProbe and SendSetEnhancedProbe change it, and they do so before their
        /// command is sent.
        /// </summary>
        protected int m_iType = (int)WdaType.Basic;

        /// <summary>
        /// Payload length of the last reply frame. ProcessCommand compares it with the expected
        /// length.
        /// </summary>
        protected int m_nResponseLength;
        /// <summary>
        /// A WDA_ERR value from the last command or connection step. Every ProcessCommand call
        /// overwrites it.
        /// </summary>
        protected int m_nLastError;
        protected bool m_bFirmwareDownload;


        protected bool m_bTraceComm;

        /// <summary>
        /// The WDA_COMM_ERR stage at which GetMsg_no_serial_port last failed. A successful read
        /// does not clear it.
        /// </summary>
        protected int m_nCommError;
        protected double m_dReading;


        /// <summary>
        /// Frame delimiters: every sent and received frame starts with STX and ends with ETX.
        /// </summary>
        protected int STX = 0x02;
        protected int ETX = 0x03;

        /// <summary>
        /// The first payload byte of a reply. ACK and ACK_DATA count as accepted, BUSY and any
        /// other value as refused.
        /// </summary>
        protected int ACK = 0xF0;
        protected int NAK = 0xF1;
        protected int ACK_DATA = 0xF2;
        protected int BUSY = 0xF3;

        /// <summary>
        /// Payload of the last reply, without STX, length or ETX. Its 254-byte size is the largest
        /// payload GetMsg_no_serial_port accepts.
        /// </summary>
        protected byte[] m_sResponse = new byte[254];
        protected string m_sErrorMsgs = "";
        /// <summary>
        /// Six bytes built by GetSid, three from each stored number, and copied into the login
        /// command.
        /// </summary>
        protected byte[] m_sSid = new byte[6];
        /// <summary>
        /// Trace text of the last exchange. SendMsg_no_serial_port replaces it with the frame it
        /// sent, and ProcessCommand clears it at the start of each command.
        /// </summary>
        protected string m_sCommMsg = "";

        /// <summary>
        /// Heartbeat timer created by StartTimer after a successful login.
        /// </summary>
        protected System.Threading.Timer tPoll = null;


        /// <summary>
        /// True only after a login reply with status 0. CloseCommPort clears it when closing
        /// succeeds.
        /// </summary>
        private bool isConnected;

        /// <summary>
        /// Stream handed in by Connect_no_serial_port. Every send and read goes through it, and
        /// ProcessCommand refuses to run while it is null.
        /// </summary>
        NetworkStream m_dataStream;

        /// <summary>
        /// Shared between the polling path and the stream parsers. The getters and
        /// GetInstrumentRead read whatever was stored last.
        /// </summary>
        ProbeReadingType reading;

        double peakRead;
        double stableReading;
        DateTime startTime;
        DateTime stopTime;
        int responseTime;

        /// <summary>
        /// State of the streaming parser that persists between sp_DataReceived calls: the payload
        /// size announced by the current frame and the count received so far.
        /// </summary>
        private int payloadLength;
        private int receivedBytes;
        #endregion
        #endregion

        /// <summary>
        /// Starts at 1, so WDA_ERR_SUCCESS is 1 and WDA_ERR_NAK is 2. The command methods pass
        /// these numbers to ProcessCommand as the expected reply length.
        /// </summary>
        public enum WDA_ERR
        {
            WDA_ERR_SUCCESS = 1,
            WDA_ERR_NAK,
            WDA_ERR_BUSY,
            WDA_ERR_SEND_FAILURE,
            WDA_ERR_INVALID_RESPONSE,
            WDA_ERR_CANNOT_OPEN_COMM_PORT,
            WDA_ERR_CANNOT_CLOSE_COMM_PORT,
            WDA_ERR_CANNOT_SET_COMM_TIMEOUTS,
            WDA_ERR_GET_COMSTATE_FAILED,
            WDA_ERR_SET_COMSTATE_FAILED,
            WDA_ERR_BUFFER_TOO_LONG,
            WDA_ERR_MALFORMED_RESPONSE,
            WDA_ERR_NOT_CONNECTED,
            WDA_ERR_FW_DOWNLOAD_NOT_INITIALIZED,
            WDA_ERR_ALREADY_CONNECTED,
            WDA_ERR_SID_FAILURE,
            WDA_ERR_ALREADY_PAIRED,
            WDA_ERR_INVALID_PARAM,
            WDA_ERR_STORAGE_TOO_SMALL,
            WDA_ERR_STORAGE_TOO_LARGE,
            WDA_ERR_BAD_SID,
            WDA_ERR_MAX
        };

        /// <summary>
        /// Identifies the stage of frame reading that failed: no STX, no length, too long, short
        /// payload, or missing ETX.
        /// </summary>
        public enum WDA_COMM_ERR
        {
            WDA_COMM_ERR_SUCCESS = 0,
            WDA_COMM_ERR_STX,
            WDA_COMM_ERR_LENGTH,
            WDA_COMM_ERR_OVERFLOW,
            WDA_COMM_ERR_PAYLOAD,
            WDA_COMM_ERR_ETX
        };

        public enum WDA_TVA_DATA
        {
            WDA_TVA_DATA_5 = 1,
            WDA_TVA_DATA_6,
            WDA_TVA_DATA_7,
            WDA_TVA_DATA_8
        };

        public enum WDA_TVA_BAUD
        {
            WDA_TVA_BAUD_1200 = 1,
            WDA_TVA_BAUD_2400,
            WDA_TVA_BAUD_4800,
            WDA_TVA_BAUD_9600
        };

        public enum WDA_TVA_PARITY
        {
            WDA_TVA_PARITY_NONE = 1,
            WDA_TVA_PARITY_ODD,
            WDA_TVA_PARITY_EVEN
        };

        public enum WDA_TVA_STOP
        {
            WDA_TVA_STOP_1 = 1,
            WDA_TVA_STOP_2
        };

        /// <summary>
        /// Command codes sent as the first payload byte. The explicit values restart the numbering.
        /// For example, WDA_CMD_START_SELECT_HOLD is 0x0C and WDA_CMD_ERASE_BUFFER is 0x13;
        /// WDA_CMD_SYSTEM_LOGIN is 0x27 and WDA_CMD_SYSTEM_LOGOUT is 0x28.
        /// </summary>
        public enum WDA_CMD
        {
            WDA_CMD_GET_PROBE_READING_1000 = 1,
            WDA_CMD_START_PROBE_SAMPLING_1000,
            WDA_CMD_STOP_PROBE_SAMPLING_1000,
            WDA_CMD_PDA_SELECT_COMMAND = 0x06,
            WDA_CMD_PDA_MENU_COMMAND,
            WDA_CMD_SET_PROBE_BASIC,
            WDA_CMD_SET_PROBE_ENHANCED,
            WDA_CMD_START_ENH_PROBE_SAMPLING,
            WDA_CMD_START_SELECT_HOLD = 0x0C,
            WDA_CMD_STOP_SELECT_HOLD,
            WDA_CMD_START_MENU_HOLD,
            WDA_CMD_STOP_MENU_HOLD,
            WDA_CMD_STORE_TO_BUFFER,
            WDA_CMD_INQUIRE_BUFFER_INFO,
            WDA_CMD_READ_FROM_BUFFER,
            WDA_CMD_ERASE_BUFFER,
            WDA_CMD_SEND_HEARTBEAT = 0x20,
            WDA_CMD_SYSTEM_SETUP,
            WDA_CMD_GET_FW_VERSION,
            WDA_CMD_RESET_WDA = 0x25,
            WDA_CMD_READ_STATUS,
            WDA_CMD_SYSTEM_LOGIN,
            WDA_CMD_SYSTEM_LOGOUT,
            WDA_CMD_BEGIN_FW_DOWNLOAD = 0x30,
            WDA_CMD_SEND_FW_RECORD,
            WDA_CMD_FINISH_FW_DOWNLOAD
        }

        /// <summary>
        /// The stream parsers store WDA_PROBE_OVERFLOW (0) as the reading type when the unit byte
        /// is not 0x98. Zero matches no WDA_READING_TYPE value, so GetInstrumentRead uses its
        /// unscaled default branch for it.
        /// </summary>
        public enum WDA_PROBE
        {
            WDA_PROBE_OVERFLOW = 0,
            WDA_PROBE_PPB,
            WDA_PROBE_PPM,
            WDA_PROBE_PERCENT
        };

        /// <summary>
        /// Bit values. GetInstrumentRead compares the stored type with these, and the streamed
        /// parsers store them for ppm.
        /// </summary>
        public enum WDA_READING_TYPE
        {
            WDA_READING_TYPE_OVERFLOW = 1,
            WDA_READING_TYPE_PPB = 2,
            WDA_READING_TYPE_PPM = 4,
            WDA_READING_TYPE_PERCENT = 8
        };

        public WDA()
        {
        }

        // Reset inactivity counter
        public void UpdateLastActivity()
        {
            // Called after every successful send and every byte read, so m_tLastActivity marks the
            // last traffic in either direction.
            m_tLastActivity = DateTime.Now;
        }

        public int GetCommTimeout()
        {
            return m_nTimeout;
        }

        /// <summary>
        /// Polls one reading. The reply must be exactly 9 payload bytes: the code byte, a status
        /// byte, two instant-value bytes, instant flags, two peak-value bytes, peak flags and the
        /// bar graph percent. The struct is cleared first, so a failed poll leaves an invalid zero
        /// reading rather than the previous one.
        /// </summary>
        public bool GetProbeReading1000()
        {
            bool nRes = false;
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_GET_PROBE_READING_1000 };
            reading = new ProbeReadingType();
            reading.m_bValid = 0;
            reading.m_nInstReading = 0;
            reading.m_nInstReadingDivider = reading.m_nInstReadingType =
                reading.m_bInstFID = reading.m_bInstPID = reading.m_nPeakReading = reading.m_nPeakReadingDivider =
                reading.m_nPeakReadingType = reading.m_bPeakFID = reading.m_bPeakPID = reading.m_nBarGraphPercent = 0;
            if (ProcessCommand(aCommand, aCommand.GetLength(0), 9))
            {
                // Status byte 0 marks the reading valid; any other value marks it invalid.
                reading.m_bValid = m_sResponse[1] != 0 ? 0 : 1;
                // Bytes 2 and 3 form a sign-and-magnitude value: the high bit is the sign and the
                // other 15 bits are the size. Example: 0x81 0x02 gives 0x0102 = 258, then -258.
                reading.m_nInstReading = ((m_sResponse[2] & 0x7F) << 8) + m_sResponse[3];
                if ((m_sResponse[2] & 0x80) > 0)
                {
                    reading.m_nInstReading = -reading.m_nInstReading;
                }
                // Top two bits select the divider index 0 to 3, the low nibble is the reading
                // type, bit 4 is the FID flag and bit 5 the PID flag. The flags are kept as the
                // masked values 0x10 and 0x20.
                reading.m_nInstReadingDivider = (m_sResponse[4] >> 6);
                reading.m_nInstReadingType = (m_sResponse[4] & 0x0F);
                reading.m_bInstFID = (m_sResponse[4] & 0x10);
                reading.m_bInstPID = (m_sResponse[4] & 0x20);
                // The peak uses the same sign-and-magnitude layout in bytes 5 and 6, stored as an
                // int.
                reading.m_nPeakReading = ((m_sResponse[5] & 0x7F) << 8) + m_sResponse[6];
                if ((m_sResponse[5] & 0x80) > 0)
                    reading.m_nPeakReading = -reading.m_nPeakReading;
                reading.m_nPeakReadingDivider = (m_sResponse[7] >> 6);
                reading.m_nPeakReadingType = (m_sResponse[7] & 0x0F);
                reading.m_bPeakFID = (m_sResponse[7] & 0x10);
                reading.m_bPeakPID = (m_sResponse[7] & 0x20);
                // Raw byte, so the value can be anything from 0 to 255.
                reading.m_nBarGraphPercent = m_sResponse[8];
                nRes = true;
            }
            else
                nRes = false;
            return nRes;
        }

        public bool ValidReading()
        {
            if (reading.m_bValid == 1)
                return true;

            return false;
        }

        /// <summary>
        /// Last distinct value from GetInstrumentRead. It starts at 0, so zero readings from the
        /// very start count as repeats too.
        /// </summary>
        double previousfRead = 0.00;

        /// <summary>
        /// Number of calls in a row whose value equalled previousfRead. It resets on a new value or
        /// after a refresh.
        /// </summary>
        short consecutiveSameReadings = 0;

        /// <summary>
        /// Converts the stored raw value using its divider index and type, then runs stall
        /// detection and peak tracking. Every call has these side effects, so calling it twice for
        /// one reading counts as two repeats.
        /// </summary>
        public double GetInstrumentRead()
        {
            double fRead = 0;
            // Maps a divider index to a divisor. An index outside 0 to 3 throws, and the catch
            // below turns that into 0.
            int[] dVals = new int[4] { 1, 10, 100, 1000 };

            try
            {
                if (reading.m_nInstReadingType == (int)WDA_READING_TYPE.WDA_READING_TYPE_PPB)
                {
                    // ppb to ppm: raw 1234 with divider 2 gives 0.01234.
                    fRead = (double)reading.m_nInstReading / dVals[reading.m_nInstReadingDivider] / 1000;
                }
                else if (reading.m_nInstReadingType == (int)WDA_READING_TYPE.WDA_READING_TYPE_PERCENT)
                {
                    // Percent to ppm: raw 1234 with divider 2 gives 123400.
                    fRead = 10000 * (double)reading.m_nInstReading / dVals[reading.m_nInstReadingDivider];
                }
                else if (reading.m_nInstReadingType == (int)WDA_READING_TYPE.WDA_READING_TYPE_OVERFLOW)
                {
                    // The fixed overflow value also becomes the peak when it exceeds the current
                    // one.
                    fRead = 999999.99;
                }
                else
                {
                    // The default branch covers ppm (4) and the 0 that the stream parsers store.
                    // Example: raw 1234 with divider 2 gives 12.34.
                    fRead = (double)reading.m_nInstReading / dVals[reading.m_nInstReadingDivider];
                }

            }
            catch
            {
                fRead = 0.0;
            }

            // Compares exactly with the last distinct value. Example: after 5.0, six further 5.0
            // readings bring the counter to 6. That triggers a refresh and restarts the counter,
            // and a failed refresh marks the reading invalid.
            if (fRead == previousfRead)
            {
                consecutiveSameReadings++;

                if (consecutiveSameReadings > 5)
                {
                    if (!refreshConnection())
                    {
                        reading.m_bValid = 0;
                    }

                    consecutiveSameReadings = 0;
                }
            }
            else
            {
                consecutiveSameReadings = 0;
                previousfRead = fRead;
            }

            if (fRead > peakRead)
            {
                peakRead = fRead;
            }

            return fRead;
        }

        /// <summary>
        /// Renders the last reply payload as decimal bytes separated by spaces. It stops after the
        /// first byte equal to ETX (3) or after all 254 bytes, so a payload that carries 3 as data
        /// is cut short there.
        /// </summary>
        public string GetInstrumentBytes()
        {
            string str = "";
            str = "Bytes: ";
            for (int i = 0; i < 254; i++)
            {
                str = str + m_sResponse[i] + " ";
                if (m_sResponse[i] == ETX)
                {
                    break;
                }
            }
            return str;
        }

        /// <summary>
        /// These four return true for any nonzero masked flag stored by GetProbeReading1000. The
        /// stream parsers never set the flags, so after streamed frames they return false.
        /// </summary>
        public bool GetInstrumentFID()
        {
            if (reading.m_bInstFID != 0)
                return true;

            return false;
        }

        public bool GetInstrumentPID()
        {
            if (reading.m_bInstPID != 0)
                return true;

            return false;
        }

        public bool GetPeakFID()
        {
            if (reading.m_bPeakFID != 0)
                return true;

            return false;
        }

        public bool GetPeakPID()
        {
            if (reading.m_bPeakPID != 0)
                return true;

            return false;
        }

        public int getBarGraphPercent()
        {
            return reading.m_nBarGraphPercent;
        }

        /// <summary>
        /// Each of these one-byte commands expects a one-byte reply (WDA_ERR_SUCCESS is 1), which
        /// is the ACK alone.
        /// </summary>
        public bool StartProbeSampling1000()
        {
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_START_PROBE_SAMPLING_1000 };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        public bool StartEnhProbeSampling()
        {
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_START_ENH_PROBE_SAMPLING };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        /// <summary>
        /// Tries up to five times with no pause between attempts, stopping at the first accepted
        /// reply. The result is logged as well as returned.
        /// </summary>
        public bool StopProbeSampling1000()
        {
            WDA_ConnectionManager.Log("Attempting to WDA_CMD_STOP_PROBE_SAMPLING_1000 command");
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_STOP_PROBE_SAMPLING_1000 };

            bool nRes = false;
            int retryCount = 0;
            while (retryCount < 5)
            {
                if (!ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS))
                {
                    retryCount++;
                }
                else
                {
                    nRes = true;
                    break;
                }
            }
            WDA_ConnectionManager.Log("WDA_CMD_STOP_PROBE_SAMPLING_1000 success:" + nRes);
            return nRes;
        }

        /// <summary>
        /// Also sent every 15 s by the timer. ProcessCommand accepts an ACK to it at any length and
        /// raises ClickStatusUpdate.
        /// </summary>
        public bool SendHeartBeat()
        {
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_SEND_HEARTBEAT };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        public bool SendSelectCommand()
        {
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_PDA_SELECT_COMMAND };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        public bool SendMenuCommand()
        {
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_PDA_MENU_COMMAND };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        /// <summary>
        /// m_iType changes before the send and stays changed even if the command fails, so from
        /// then on streamed frames go to the basic parser.
        /// </summary>
        public bool SendSetBasicProbe()
        {
            m_iType = (int)WdaType.Basic;

            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_SET_PROBE_BASIC };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        /// <summary>
        /// m_iType changes before the send and stays changed even if the command fails, so from
        /// then on streamed frames go to the enhanced parser.
        /// </summary>
        public bool SendSetEnhancedProbe()
        {
            m_iType = (int)WdaType.Enhanced;

            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_SET_PROBE_ENHANCED };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        /// <summary>
        /// Needs a 2-byte reply: the ACK and then the status byte. On failure nStatus keeps the
        /// caller's value.
        /// </summary>
        public bool ReadStatus(ref int nStatus)
        {
            bool nRes = false;
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_READ_STATUS };
            if (ProcessCommand(aCommand, aCommand.GetLength(0), 2))
            {
                nStatus = (int)m_sResponse[1];
                nRes = true;
            }
            return nRes;
        }

        /// <summary>
        /// Returns whether the reset command was accepted, but tears the link down in either case.
        /// </summary>
        public bool ResetWDA()
        {
            bool nRes = false;
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_RESET_WDA };
            if (ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS))
            {
                nRes = true;

            }
            // Runs whether or not the reset was accepted. CloseCommPort clears isConnected when it
            // succeeds, so the Disconnect call that follows skips the logout and only closes again
            // and stops the timer.
            StopTimer();
            CloseCommPort();
            Disconnect(true);
            return nRes;
        }

        /// <summary>
        /// Needs a 4-byte reply: the ACK, then the version, revision and engineering bytes. On
        /// failure all three outputs stay 0.
        /// </summary>
        public bool GetFWVersion(out int nVersion, out int nRevision, out int nEngineering)
        {
            bool nRes = false;
            nVersion = 0;
            nRevision = 0;
            nEngineering = 0;

            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_GET_FW_VERSION };
            if (ProcessCommand(aCommand, aCommand.GetLength(0), 4))
            {
                nVersion = m_sResponse[1];
                nRevision = m_sResponse[2];
                nEngineering = m_sResponse[3];
                nRes = true;
            }
            return nRes;
        }

        public bool FWEraseBuffer()
        {
            byte[] aCommand = new byte[1] { (byte)WDA_CMD.WDA_CMD_ERASE_BUFFER };
            return ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_SUCCESS);
        }

        public bool IsConnected
        {
            get
            {
                return isConnected;
            }
            set
            {
                isConnected = value;
            }
        }

        /// <summary>
        /// The number is a WDA_ERR value. GetLastErrorMsg returns the same number as text, not the
        /// enum name.
        /// </summary>
        public int GetLastError()
        {
            return m_nLastError;
        }

        public static string GetDescription(System.Object enumValue, string defDesc)
        {
            enumValue.GetType().GetField(enumValue.ToString());
            return defDesc;
        }

        public string GetLastErrorMsg()
        {
            return m_nLastError.ToString();
        }

        public void SetCommTraceMode(bool bEnable)
        {
            m_bTraceComm = bEnable;
        }

        public int GetCommError()
        {
            return m_nCommError;
        }

        public string GetCommMsg()
        {
            return m_sCommMsg;
        }

        /// <summary>
        /// Closes and disposes the stream. An InvalidOperationException records
        /// WDA_ERR_CANNOT_CLOSE_COMM_PORT. Any other exception, including the one from a stream
        /// that was never set, records WDA_ERR_GET_COMSTATE_FAILED. In both cases isConnected keeps
        /// its value.
        /// </summary>
        public void CloseCommPort()
        {
            try
            {
                m_dataStream.Close();
                m_dataStream.Dispose();
                isConnected = false;
                WDA_ConnectionManager.Log("TVA: COM port closed successfully");
            }
            catch (InvalidOperationException)
            {
                m_nLastError = (int)WDA_ERR.WDA_ERR_CANNOT_CLOSE_COMM_PORT;
            }
            catch
            {
                m_nLastError = (int)WDA_ERR.WDA_ERR_GET_COMSTATE_FAILED;
            }
        }

        /// <summary>
        /// Logs out if connected, then closes the stream and stops the heartbeat on every path.
        /// </summary>
        public bool Disconnect(bool bForce)
        {
            // Resets the stream parser, so bytes from the next session start a fresh search for
            // STX.
            currentReadingState = WDAReadingState.ExpectingSTX;

            bool nRes = false;
            byte[] aCommand = new Byte[1] { (byte)WDA_CMD.WDA_CMD_SYSTEM_LOGOUT };
            if (IsConnected == true)
            {
                aCommand[0] = (byte)WDA_CMD.WDA_CMD_SYSTEM_LOGOUT;
                // Logout expects a 2-byte reply (WDA_ERR_NAK is 2): the ACK, then a status byte in
                // which 0 means logged out.
                if (ProcessCommand(aCommand, aCommand.GetLength(0), (int)WDA_ERR.WDA_ERR_NAK))
                {
                    if (m_sResponse[1] == 0)
                    {
                        nRes = true;

                        WDA_ConnectionManager.Log("TVA: WDA_CMD_SYSTEM_LOGOUT sent and responded to successfully");
                    }
                    else
                    {
                        WDA_ConnectionManager.Log("TVA: WDA_CMD_SYSTEM_LOGOUT did not result in a valid response");

                        m_nLastError = (int)WDA_ERR.WDA_ERR_ALREADY_PAIRED;
                        nRes = false;
                    }
                }
            }
            else
            {
                isConnected = false;
                WDA_ConnectionManager.Log("TVA not connected so we did not attempt to send WDA_CMD_SYSTEM_LOGOUT");
            }
            CloseCommPort();
            // Set after closing, so callers get true whatever the logout reply was. The logout
            // outcome shows only in the log and in GetLastError.
            nRes = true;
            StopTimer();
            return nRes;
        }

        /// <summary>
        /// The callback runs on a thread pool thread: first after DUETIME, then every POLLTIME.
        /// </summary>
        public void StartTimer()
        {
            tPoll = new System.Threading.Timer(new TimerCallback(CheckWDAStatus), null, DUETIME, POLLTIME);
        }

        public void StopTimer()
        {
            if (tPoll != null)
            {
                WDA_ConnectionManager.Log("TVA heartbeat timer disabled");
                tPoll.Dispose();
            }
        }

        /// <summary>
        /// Runs on the timer thread, so its heartbeat can overlap a caller's command. The only
        /// coordination with other commands is the bounded wait in TakeComPort.
        /// </summary>
        private void CheckWDAStatus(Object state)
        {
            SendHeartBeat();
        }
        /// <summary>
        /// Logs in over a stream opened elsewhere. The order is: store the stream, build the SID,
        /// send the login, and only on status 0 start the heartbeat timer and set IsConnected.
        /// Every failure path closes the stream.
        /// </summary>
        public bool Connect_no_serial_port(System.Net.Sockets.NetworkStream dataStream, bool bOverride)
        {
            m_dataStream = dataStream;
            isConnected = false;
            currentReadingState = WDAReadingState.ExpectingSTX;

            bool nRes = false;
            if (GetSid() == true)
            {
                if (IsConnected == false)
                {
                    // For the 6-byte SID the login payload is 14 bytes: the command, the six SID
                    // bytes, each SID byte times PRIME cut to its low 8 bits, then 0xFF to
                    // override an existing pairing or 0x00.
                    byte[] aCommand = new byte[(m_sSid.Length * 2) + 2];
                    aCommand[0] = (byte)WDA_CMD.WDA_CMD_SYSTEM_LOGIN;
                    Buffer.BlockCopy(m_sSid, 0, aCommand, 1, m_sSid.Length);
                    for (int i = 0; i < m_sSid.Length; i++)
                    {
                        aCommand[m_sSid.Length + 1 + i] = (byte)(m_sSid[i] * PRIME);
                    }
                    aCommand[(m_sSid.Length * 2) + 1] = (byte)(bOverride == true ? 0xFF : 0x00);

                    try
                    {
                        for (int i = 0; i < 5; i++)
                        {
                            WDA_ConnectionManager.Log("Sending WDA_CMD_SYSTEM_LOGIN");
                            // Only a failed exchange is retried, up to five times 100 ms apart.
                            // Any accepted 2-byte reply ends the loop, whatever its status byte
                            // says.
                            if (this.ProcessCommand(aCommand, aCommand.Length, (int)WDA_ERR.WDA_ERR_NAK))
                            {
                                // Status 0 means logged in, 1 already paired and 2 a bad SID. Any
                                // other value is recorded as a NAK.
                                if (m_sResponse[1] == 0)
                                {
                                    StartTimer();
                                    nRes = true;
                                }
                                else if (m_sResponse[1] == 1)
                                    m_nLastError = (int)WDA_ERR.WDA_ERR_ALREADY_PAIRED;
                                else if (m_sResponse[1] == 2)
                                    m_nLastError = (int)WDA_ERR.WDA_ERR_BAD_SID;
                                else
                                    m_nLastError = (int)WDA_ERR.WDA_ERR_NAK;

                                IsConnected = nRes;
                                break; //successfully sent a command to the device therefore break out of the for loop
                            }
                            WDA_ConnectionManager.Log("Failed to process the request successfully");
                            Thread.Sleep(100);
                        }
                    }
                    catch(Exception oException)
                    {
                        WDA_ConnectionManager.Log("Failed to process the request successfully. Exception:" + oException.Message);
                        CloseCommPort();
                    }
                    // Covers both a refused login and five failed exchanges, so the stream is
                    // never left open without a login.
                    if (nRes == false) CloseCommPort();
                }
                else
                {
                    m_nLastError = (int)WDA_ERR.WDA_ERR_ALREADY_CONNECTED;
                    nRes = false;
                }
            }
            else
            {
                m_nLastError = (int)WDA_ERR.WDA_ERR_SID_FAILURE;
                nRes = false;
            }
            return nRes;
        }

        /// <summary>
        /// Link ownership flag. TakeComPort sets it to false. The end of ProcessCommand and of
        /// sp_DataReceived set it back to true without taking comPortLock.
        /// </summary>
        private bool comPortIsFree = true;
        /// <summary>
        /// Held while a thread checks and takes comPortIsFree, so two threads cannot both find
        /// the link free and take it.
        /// </summary>
        private readonly object comPortLock = new object();

        /// <summary>
        /// Waits at most 50 x 10 ms, about half a second, for another caller to release the link,
        /// then takes it anyway.
        /// </summary>
        private void TakeComPort()
        {
            lock (comPortLock)
            {
                int retryCounter = 0;
                while (comPortIsFree == false && retryCounter < 50)
                {
                    retryCounter++;
                    Thread.Sleep(10);
                }
                comPortIsFree = false;
            }
        }

        /// <summary>
        /// Performs one request and reply. It takes the link, drains pending bytes so an old reply
        /// is not read as this one, sends the frame, waits 100 ms, reads one frame into m_sResponse
        /// and judges it. nExpectedResponseLength is the exact payload length wanted, and 0 accepts
        /// any length. Returns true only for an accepted reply; otherwise m_nLastError names the
        /// failing step.
        /// </summary>
        public bool ProcessCommand(byte[] pPayload, int nPayloadLength, int nExpectedResponseLength)
        {
            bool final = false;
            m_sCommMsg = "";

            System.BitConverter.ToString(pPayload);
            if (m_dataStream != null)
            {
                TakeComPort();

                int bp = 0;

                while (GetByte_no_serial_port(ref bp)) ; //clear the serial port receive buffer of any data lingering

                if (SendMsg_no_serial_port(pPayload, nPayloadLength))
                {
                    // GetByte_no_serial_port does not wait for data. The reply must start arriving
                    // within this 100 ms pause, or GetMsg_no_serial_port finds no STX and the
                    // command fails.
                    Thread.Sleep(100);

                    if (GetMsg_no_serial_port(ref m_sResponse, ref m_nResponseLength, m_sResponse.Length))
                    {
                        if (m_nResponseLength >= 1)
                        {
                            if (m_sResponse[0] == ACK || m_sResponse[0] == ACK_DATA)
                            {
                                // Special case to use the heartbeat to notify the caller of the click status to update the click button.
                                if (pPayload.Length >= 1 && pPayload[0] == (int)WDA_CMD.WDA_CMD_SEND_HEARTBEAT)
                                {
                                    try
                                    {
                                        // With no subscriber the handler field is null and the
                                        // call throws. The catch logs that, and the reply is still
                                        // judged below.
                                        clickStatusUpdateHandler(this, new ClickStatusUpdateArgs("ACK"));
                                    }
                                    catch (Exception oException)
                                    {
                                        WDA_ConnectionManager.Log("Encountered an error while trying to update instrument reading status:" + oException.Message);
                                    }
                                }

                                // Heartbeats pass on any ACK whatever their length. Other commands
                                // need the exact length unless 0 was passed. Example: ReadStatus
                                // passes 2, so a 1-byte ACK alone gives
                                // WDA_ERR_MALFORMED_RESPONSE.
                                if ((pPayload.Length >= 1 && pPayload[0] == (int)WDA_CMD.WDA_CMD_SEND_HEARTBEAT) || m_nResponseLength == nExpectedResponseLength || nExpectedResponseLength == 0)
                                {
                                    final = true;
                                    m_nLastError = (int)WDA_ERR.WDA_ERR_SUCCESS;
                                }
                                else
                                {
                                    m_nLastError = (int)WDA_ERR.WDA_ERR_MALFORMED_RESPONSE;
                                }
                            }
                            else if (m_sResponse[0] == BUSY)
                            {
                                m_nLastError = (int)WDA_ERR.WDA_ERR_BUSY;
                            }
                            else
                            {
                                m_nLastError = (int)WDA_ERR.WDA_ERR_NAK;
                            }
                        }
                        else
                        {
                            m_nLastError = (int)WDA_ERR.WDA_ERR_MALFORMED_RESPONSE;
                        }
                    }
                    else
                    {
                        m_nLastError = (int)WDA_ERR.WDA_ERR_INVALID_RESPONSE;
                    }
                }
                else
                {
                    m_nLastError = (int)WDA_ERR.WDA_ERR_SEND_FAILURE;
                }
            }
            else
            {
                m_sCommMsg = "WDA_ERR_NOT_CONNECTED";
                m_nLastError = (int)WDA_ERR.WDA_ERR_NOT_CONNECTED;
            }
            if (m_bTraceComm == true)
            {
                m_sCommMsg = m_sCommMsg + "\r\n";
            }
            // Released on every path before returning, so the next TakeComPort call does not wait.
            comPortIsFree = true;
            return final;
        }

        /// <summary>
        /// Frames the payload as STX, length high byte, length low byte, the payload and ETX. The
        /// heartbeat 0x20 goes out as 02 00 01 20 03. A write exception returns false. The trace
        /// text is rebuilt from the whole frame.
        /// </summary>
        private bool SendMsg_no_serial_port(byte[] pPayload, int nPayloadLength)
        {
            int nBufferLength = nPayloadLength + 4;
            int i;
            for (i = 0; i < nPayloadLength; i++)
            {
                m_sCommMsg = m_sCommMsg + " " + pPayload[i].ToString();
            }
            byte[] pBuffer = new byte[nBufferLength];
            pBuffer[0] = (byte)STX;
            pBuffer[1] = (byte)(nPayloadLength >> 8);
            pBuffer[2] = (byte)(nPayloadLength & 0xFF);
            for (i = 3; i < nPayloadLength + 3; i++)
            {
                pBuffer[i] = pPayload[i - 3];
            }
            pBuffer[nPayloadLength + 3] = (byte)ETX;
            m_sCommMsg = "Send: ";
            for (i = 0; i < nBufferLength; i++)
            {
                m_sCommMsg = m_sCommMsg + " " + pBuffer[i].ToString();
            }

            WDA_ConnectionManager.Log("Sending Raw Data:<" + BitConverter.ToString(pBuffer) + ">");

            // send data through sockets
            try
            {
                if (m_dataStream != null)
                {
                    m_dataStream.Write(pBuffer, 0, pBuffer.Length);
                }
                UpdateLastActivity();
            }
            catch (System.Exception e)
            {
                string s = e.Message;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads one frame. It skips bytes until STX, reads a big-endian length, checks that length
        /// against nPayloadMaxLength, copies that many bytes into pPayload from index 0, then needs
        /// ETX. Example: 02 00 02 F2 00 03 yields length 2 and payload F2 00. Each failure sets
        /// m_nCommError to its stage and returns false.
        /// </summary>
        private bool GetMsg_no_serial_port(ref byte[] pPayload, ref int nPayloadLength, int nPayloadMaxLength)
        {
            if (m_bTraceComm == true)
            {
                m_sCommMsg += "\r\nRecv: ";
            }

            int bp = 0;
            bool bSTXFound = false;
            bool bLengthFound = false;

            while (GetByte_no_serial_port(ref bp))
            {
                if (bp == STX)
                {
                    bSTXFound = true;
                    break;
                }
            }
            if (bSTXFound == false)
            {
                m_nCommError = (int)WDA_COMM_ERR.WDA_COMM_ERR_STX;
                return false;
            }
            int j = 0;
            if (GetByte_no_serial_port(ref bp))
            {
                // High byte first: bytes 0x01 and 0x02 give 258.
                j = bp << 8;
                if (GetByte_no_serial_port(ref bp))
                {
                    j += bp;
                    nPayloadLength = j;
                    bLengthFound = true;
                }
            }
            if (bLengthFound == false)
            {
                m_nCommError = (int)WDA_COMM_ERR.WDA_COMM_ERR_LENGTH;
                return false;
            }
            // An oversize frame is discarded along with every other byte available now, so the
            // next read starts at fresh data.
            if (nPayloadLength > nPayloadMaxLength)
            {
                while (GetByte_no_serial_port(ref bp));
                m_nCommError = (int)WDA_COMM_ERR.WDA_COMM_ERR_OVERFLOW;
                return false;
            }
            int k = 0;
            for (int i2 = 0; i2 < nPayloadLength; i2++)
            {
                if (GetByte_no_serial_port(ref bp))
                {
                    pPayload[k] = (byte)bp;
                    k++;
                }
                else
                {
                    m_nCommError = (int)WDA_COMM_ERR.WDA_COMM_ERR_PAYLOAD;
                    return false;
                }
            }
            // The full payload arrived, but the frame only counts if the very next byte is ETX.
            if (GetByte_no_serial_port(ref bp))
            {
                if (bp == ETX)
                {
                    return true;
                }
                else
                {
                    m_nCommError = (int)WDA_COMM_ERR.WDA_COMM_ERR_ETX;
                }
            }
            else
            {
                m_nCommError = (int)WDA_COMM_ERR.WDA_COMM_ERR_ETX;
            }
            return false;
        }

        /// <summary>
        /// Returns the converted reading as text. It returns "-999" when the converted value equals
        /// -999.00. Otherwise it returns "Err", including when GetReading chose to refresh and the
        /// refresh failed. The else branches call GetInstrumentRead again, which moves the stall
        /// counter and peak check once more.
        /// </summary>
        public string WDAProbeReading()
        {
            string sInstRead = "Err";

            try
            {
                if (GetReading())
                {
                    if (ValidReading())
                    {
                        sInstRead = GetInstrumentRead().ToString();

                    }
                    else if (GetInstrumentRead() == -999.00)
                    {
                        sInstRead = "-999";
                    }
                    else
                    {
                        WDA_ConnectionManager.Log("Received an invalid reading from the WDA device which could mean it is offline. The reading was:" + GetInstrumentRead().ToString());
                        sInstRead = "Err";
                    }
                }
            }
            catch (Exception oException)
            {
                WDA_ConnectionManager.Log("Encountered an exception while trying to read from the WDA device:" + oException.Message);
                sInstRead = "Err";
            }
            return sInstRead;
        }
        delegate void SetTextDeleg(string text);

        /// <summary>
        /// Drains every byte available now through a frame state machine. The state and bBuffer
        /// persist between calls, so a frame split across two calls is completed on the next one.
        /// Each complete frame goes to ParseDataByteByByte or ParseDataEnh according to m_iType.
        /// Only the last frame parsed in a call remains in reading.
        /// </summary>
        private void sp_DataReceived()
        {
            int bp = 0;

            try
            {
                TakeComPort();

                while (GetByte_no_serial_port(ref bp))
                {
                    WDA_ConnectionManager.Log("SP Data Received: RAW Byte:" + string.Format("{0:X}", bp));

                    switch (currentReadingState)
                    {
                        case WDAReadingState.ExpectingSTX:
                            // Bytes before STX are dropped. STX clears the buffer and starts a new
                            // frame.
                            if (bp == STX)
                            {
                                bBuffer.Clear();
                                bBuffer.Add((byte)STX);
                                currentReadingState = WDAReadingState.ExpectingLengthFirstByte;
                            }
                            break;
                        case WDAReadingState.ExpectingLengthFirstByte:
                            bBuffer.Add((byte)bp);
                            currentReadingState = WDAReadingState.ExpectingLengthSecondByte;
                            break;
                        case WDAReadingState.ExpectingLengthSecondByte:
                            bBuffer.Add((byte)bp);

                            // The two length bytes are joined as decimal text and parsed. For
                            // example, 0 and 9 give "09", so 9 payload bytes follow.
                            payloadLength = int.Parse(string.Format("{0:d}{1:d}", bBuffer[1], bBuffer[2]));
                            receivedBytes = 0;

                            currentReadingState = WDAReadingState.ExpectingData;
                            break;
                        case WDAReadingState.ExpectingData:
                            receivedBytes++;
                            bBuffer.Add((byte)bp);

                            if (receivedBytes >= payloadLength)
                            {
                                currentReadingState = WDAReadingState.ExpectingETX;
                            }
                            break;
                        case WDAReadingState.ExpectingETX:
                            // A byte other than ETX here is dropped, and the parser keeps waiting
                            // for ETX.
                            if (bp == ETX)
                            {
                                bBuffer.Add((byte)bp);

                                if (m_iType == (int)WdaType.Basic && bBuffer.Count > 0)
                                {
                                    ParseDataByteByByte(bBuffer.ToArray());
                                }
                                else if (m_iType == (int)WdaType.Enhanced && bBuffer.Count > 0)
                                {
                                    ParseDataEnh(bBuffer.ToArray());
                                }
                                else
                                {
                                    WDA_ConnectionManager.Log("Data received but not processed because the device m_iType is:" + m_iType);
                                }

                                currentReadingState = WDAReadingState.ExpectingSTX;
                            }
                            break;
                        case WDAReadingState.Unknown:
                        default:
                            WDA_ConnectionManager.Log("Reading state is: Unknown");
                            break;
                    }
                }
                try
                {
                    // The setting read may throw; that is swallowed so that logging never stops
                    // the link from being released.
                    if (UserSettingsService.Settings.OperateInDebugMode == true)
                    {
                        WDA_ConnectionManager.Log("Raw Data Received:<" + BitConverter.ToString(bBuffer.ToArray()) + ">");
                    }
                }
                catch (Exception)
                {
                }
                comPortIsFree = true;
            }
            catch (Exception exception)
            {
                WDA_ConnectionManager.Log("Encountered an exception while interpreting data received(WDA):" + exception.Message);
                // Also released when parsing throws, for example when an index in a parser runs
                // past the end of the frame.
                comPortIsFree = true;
            }
        }

        /// <summary>
        /// States of the streaming parser, in the order a frame's bytes arrive.
        /// </summary>
        private enum WDAReadingState { Unknown, ExpectingSTX, ExpectingLengthFirstByte, ExpectingLengthSecondByte, ExpectingData, ExpectingETX };

        /// <summary>
        /// Persists across sp_DataReceived calls. Disconnect and Connect_no_serial_port reset it to
        /// ExpectingSTX.
        /// </summary>
        private WDAReadingState currentReadingState = WDAReadingState.ExpectingSTX;

        /// <summary>
        /// Holds the frame being assembled, starting with STX and the two length bytes.
        /// </summary>
        private List<byte> bBuffer = new List<byte>();

        /// <summary>
        /// Overwrites a fixed file with the buffer followed by iSize, which BinaryWriter writes as
        /// a 4-byte little-endian int.
        /// </summary>
        private void WriteFile(int iSize, byte[] buffer)
        {
            using (FileStream currentFile = new FileStream(@"\My Documents\csharp_enh.txt", FileMode.Create))
            {
                using (BinaryWriter writer = new BinaryWriter(currentFile))
                {
                    writer.Write(buffer);
                    writer.Write(iSize);
                    writer.Close();
                 }
            }
        }

        /// <summary>
        /// Decodes a whole frame with the same layout that ParseDataByteByByte uses, but without
        /// checking the STX, ETX or reply code.
        /// </summary>
        private void ParseData(byte[] bBuffer)
        {
            if(bBuffer.Length < 10)
            {
                reading.m_bValid = 0;
                WDA_ConnectionManager.Log("Skipping attempt to ParseData given the length is less than minimum required" );
                reading.m_nInstReading = double.MinValue;
                return;
            }
            string sRead = "";
            short sDivider = 0;

            char val1;
            char val2;
            char val3;
            char val4;
            byte divByte = bBuffer[8];

            // Only 0x82, 0x84 and 0x88 give divider indexes 1, 2 and 3; every other byte gives 0.
            switch (divByte)
            {
                case 0x80:
                    sDivider = 0;
                    break;
                case 0x88:
                    sDivider = 3;
                    break;
                case 0x84:
                    sDivider = 2;
                    break;
                case 0x82:
                    sDivider = 1;
                    break;
                case 0x81:
                    sDivider = 0;
                    break;
                case 0x8F:
                    sDivider = 0;
                    break;
                default:
                    sDivider = 0;
                    break;
            }

            val1 = getCharFromByte(bBuffer[4]);
            val2 = getCharFromByte(bBuffer[5]);
            val3 = getCharFromByte(bBuffer[6]);
            val4 = getCharFromByte(bBuffer[7]);
            // Bytes 4 to 7 become characters. For example, '0' '1' '2' '3' gives "0123", which
            // parses as 123. With divider byte 0x84 (index 2), GetInstrumentRead then returns
            // 1.23.
            sRead = string.Format("{0:d}{1:d}{2:d}{3:d}", val1, val2, val3, val4);

            sRead = sRead.Trim();

            // A blank value, "Err" or four NUL characters marks the reading invalid with -999 as
            // its value. In that case the divider and type keep their old values.
            if (sRead == "Err" || sRead == "" || sRead == "\0\0\0\0")
            {
                reading.m_bValid = 0;
                reading.m_nInstReading = -999.00;
            }
            else
            {
                try
                {
                    reading.m_bValid = 1;
                    reading.m_nInstReading = double.Parse(sRead);
                    reading.m_nInstReadingDivider = sDivider;

                    // Unit byte 0x98 stores ppm. Anything else stores 0, which GetInstrumentRead
                    // also leaves unscaled.
                    if (bBuffer[10] == 0x98)
                        reading.m_nInstReadingType = (int)WDA_READING_TYPE.WDA_READING_TYPE_PPM;
                    else
                        reading.m_nInstReadingType = (int)WDA_PROBE.WDA_PROBE_OVERFLOW;
                }
                catch (Exception oException)
                {
                    reading.m_bValid = 0;
                    WDA_ConnectionManager.Log("Received exception in ParseData for received data[" + sRead + "] Exception is:" + oException.Message);
                    reading.m_nInstReading = double.MinValue;
                }
            }
        }

        /// <summary>
        /// Parses one whole frame from the stream. Index 0 is STX, 1 and 2 the length, 3 the reply
        /// code, 4 to 7 the reading characters, 8 the divider byte and 10 the unit byte. Only an
        /// ACK_DATA frame changes the reading; other codes leave the previous reading in place.
        /// </summary>
        private void ParseDataByteByByte(byte[] bBuffer)
        {
            if (bBuffer.Length < 5)
            {
                reading.m_bValid = 0;
                WDA_ConnectionManager.Log("Skipping attempt to ParseData given the length is less than minimum required");
                reading.m_nInstReading = double.MinValue;
                return;
            }

            if (bBuffer[0] == STX)
            {
                // Uses the same decimal joining as sp_DataReceived. ETX is expected right after
                // the payload, at index payloadLength + 3. An index past the end throws to the
                // catch in sp_DataReceived.
                int payloadLength = int.Parse(string.Format("{0:d}{1:d}", bBuffer[1], bBuffer[2]));

                //make sure we received the ETX packet at this point too
                if (bBuffer[payloadLength + 3] != ETX)
                {
                    reading.m_bValid = 0;
                    WDA_ConnectionManager.Log("Did not receive ETX packet for data received");
                    reading.m_nInstReading = double.MinValue;
                    return;
                }

                if (bBuffer[3] == ACK_DATA)
                {
                    string sRead = "";
                    short sDivider = 0;

                    if (bBuffer.Length <= 8)
                    {
                        WDA_ConnectionManager.Log("Buffer length insufficient for parsing data byte by byte. Aborting attempt.");
                        return;
                    }

                    char val1;
                    char val2;
                    char val3;
                    char val4;
                    byte divByte = bBuffer[8];

                    // Only 0x82, 0x84 and 0x88 give divider indexes 1, 2 and 3; every other byte
                    // gives 0.
                    switch (divByte)
                    {
                        case 0x80:
                            sDivider = 0;
                            break;
                        case 0x88:
                            sDivider = 3;
                            break;
                        case 0x84:
                            sDivider = 2;
                            break;
                        case 0x82:
                            sDivider = 1;
                            break;
                        case 0x81:
                            sDivider = 0;
                            break;
                        case 0x8F:
                            sDivider = 0;
                            break;
                        default:
                            sDivider = 0;
                            break;
                    }

                    val1 = getCharFromByte(bBuffer[4]);
                    val2 = getCharFromByte(bBuffer[5]);
                    val3 = getCharFromByte(bBuffer[6]);
                    val4 = getCharFromByte(bBuffer[7]);
                    sRead = string.Format("{0:d}{1:d}{2:d}{3:d}", val1, val2, val3, val4);

                    sRead = sRead.Trim();

                    // A blank value, "Err" or four NUL characters marks the reading invalid with
                    // -999. A parse failure below marks it invalid with double.MinValue instead.
                    if (sRead == "Err" || sRead == "" || sRead == "\0\0\0\0")
                    {
                        reading.m_bValid = 0;
                        reading.m_nInstReading = -999.00;
                    }
                    else
                    {
                        try
                        {
                            reading.m_bValid = 1;
                                reading.m_nInstReading = double.Parse(sRead);
                                reading.m_nInstReadingDivider = sDivider;

                                if (bBuffer[10] == 0x98)
                                    reading.m_nInstReadingType = (int)WDA_READING_TYPE.WDA_READING_TYPE_PPM;
                                else
                                    reading.m_nInstReadingType = (int)WDA_PROBE.WDA_PROBE_OVERFLOW;
                        }
                        catch (Exception oException)
                        {
                            reading.m_bValid = 0;
                            WDA_ConnectionManager.Log("Received exception in ParseData for received data[" + sRead + "] Exception is:" + oException.Message);
                            reading.m_nInstReading = double.MinValue;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Scans the frame for 0x02 and copies it, with the nine bytes after it, into bBuf, handing
        /// each 10-byte group to getReading. Any 0x02 inside a group restarts that group. A group
        /// cut short at the end of the buffer is dropped, and bBuf is reused from one group to the
        /// next.
        /// </summary>
        private void ParseDataEnh(byte[] bBuffer)
        {
            byte[] bBuf = new byte[12];
            short found = 0;
            short i = 0;

            foreach (byte b in bBuffer)
            {
                if (b == 0x02)
                {
                    i = 0;
                    bBuf[i] = 0x02;
                    found = 1;
                    i++;
                }
                else if (found == 1)
                {
                    bBuf[i] = b;
                    i++;
                }

                if (found == 1 && i == 10)
                {
                    found = 0;
                    getReading(bBuf);
                }
            }
        }

        /// <summary>
        /// Decodes a 10-byte group: index 6 is the divider byte, indexes 1 to 5 are five characters
        /// and index 8 is the unit byte. Characters other than digits and '-' become spaces, and
        /// Trim removes them from the ends, so "  123" parses as 123.
        /// </summary>
        private void getReading(byte[] bBuf)
        {
            string sRead = "";
            short sDivider = 0;

            if (bBuf.Length <= 6)
            {
                WDA_ConnectionManager.Log("Buffer length insufficient for data reading. Exiting.");
                return;
            }

            switch (bBuf[6])
            {
                case 0x80:
                    sDivider = 0;
                    break;
                case 0x88:
                    sDivider = 3;
                    break;
                case 0x84:
                    sDivider = 2;
                    break;
                case 0x82:
                    sDivider = 1;
                    break;
                case 0x81:
                    sDivider = 0;
                    break;
                case 0x8F:
                    sDivider = 0;
                    break;
                default:
                    sDivider = 0;
                    break;
            }

            char val1 = getCharFromByte(chkASCIINum(bBuf[1]));
            char val2 = getCharFromByte(chkASCIINum(bBuf[2]));
            char val3 = getCharFromByte(chkASCIINum(bBuf[3]));
            char val4 = getCharFromByte(chkASCIINum(bBuf[4]));
            char val5 = getCharFromByte(chkASCIINum(bBuf[5]));

            try
            {
                sRead = string.Format("{0:d}{1:d}{2:d}{3:d}{4:d}", val1, val2, val3, val4, val5);
                sRead = sRead.Trim();

                // Blank or "Err" marks the reading invalid with double.MinValue. A double.Parse
                // failure lands in the catch and does the same.
                if (sRead == "Err" || sRead == "")
                {
                    reading.m_bValid = 0;
                    reading.m_nInstReading = double.MinValue;
                }
                else
                {
                    reading.m_bValid = 1;
                    reading.m_nInstReading = double.Parse(sRead);
                    reading.m_nInstReadingDivider = sDivider;

                    if (bBuf[8] == 0x98)
                        reading.m_nInstReadingType = (int)WDA_READING_TYPE.WDA_READING_TYPE_PPM;
                    else
                        reading.m_nInstReadingType = (int)WDA_PROBE.WDA_PROBE_OVERFLOW;
                }
            }
            catch (Exception)
            {
                reading.m_bValid = 0;
                reading.m_nInstReading = double.MinValue;
            }
        }

        /// <summary>
        /// Passes digits 0x30 to 0x39 and '-' (0x2D) through unchanged and turns every other byte
        /// into a space.
        /// </summary>
        private byte chkASCIINum(byte b)
        {
            if ((b >= 0x30 && b <= 0x39) || b == 0x2D)
            {
                return b;
            }
            else
            {
                return 0x20;
            }
        }

        /// <summary>
        /// Maps a byte to the character with the same code, for example 0x31 to '1'. The round trip
        /// through decimal text gives the same result as a direct cast.
        /// </summary>
        private char getCharFromByte(byte bHex)
        {
            int x = Convert.ToInt32(bHex.ToString());
            return System.Convert.ToChar(x);
        }

        private event System.EventHandler<ClickStatusUpdateArgs> clickStatusUpdateHandler;

        /// <summary>
        /// ProcessCommand raises this with "ACK" each time a heartbeat is acknowledged. It runs on
        /// whatever thread sent the heartbeat, often the timer thread. The add and remove accessors
        /// are synchronized on the instance.
        /// </summary>
        public event System.EventHandler<ClickStatusUpdateArgs> ClickStatusUpdate
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { clickStatusUpdateHandler += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { clickStatusUpdateHandler -= value; }
        }

        private void si_DataReceived(string data)
        {

        }

        int refreshCountdown = 0;

        /// <summary>
        /// Non-blocking read of one byte: it returns false at once when no data is available or
        /// when a read throws, logging the latter. A successful read updates the last-activity
        /// time.
        /// </summary>
        public bool GetByte_no_serial_port(ref int bp)
        {
            bool nRes = false;

            try
            {
                byte[] bBuf = new byte[1];
                int nRead = 0;

                if (m_dataStream != null && m_dataStream.DataAvailable)
                {
                    nRead = m_dataStream.Read(bBuf, 0, bBuf.Length);
                    if (nRead == 1)
                    {
                        bp = bBuf[0];
                        nRes = true;
                    }
                }
            }
            catch (Exception oException)
            {
                WDA_ConnectionManager.Log("Failed to get byte from read stream:" + oException.Message);
            }
            if (nRes == true)
            {
                UpdateLastActivity();
            }
            return nRes;
        }

        /// <summary>
        /// Either refreshes the link or takes one reading, depending on the time elapsed since
        /// StartTime and on the selected device setting. It returns false only when a refresh
        /// fails.
        /// </summary>
        public bool GetReading()
        {
            DateTime ct = DateTime.Now;

            TimeSpan t = ct.Subtract(WDA_ConnectionManager.CWDA.StartTime);

            // Only the minutes and seconds parts are used, so hours drop out: 1 h 0 min 10 s
            // counts as 10. When the count is a multiple of 30 the call refreshes instead of
            // reading. Example: 1 min 30 s gives 90, whose remainder by 30 is 0. This includes 0
            // right after StartNewReadings, and every call within such a second refreshes.
            int timeSpent = t.Minutes * 60 + DateTime.Now.Subtract(WDA_ConnectionManager.CWDA.StartTime).Seconds;

            if (Math.IEEERemainder(timeSpent, 30.00) == 0.00)
            {
                WDA_ConnectionManager.Log("Refreshing stale WDA connection");

                return refreshConnection();
            }

            // The 1000 basic selection polls a reading through a command. Every other selection
            // consumes bytes the device pushed, through sp_DataReceived.
            if (UserSettingsService.Settings.SelectedWDA == "WDA 1000 Basic")
            {
                WDA_ConnectionManager.CWDA.GetProbeReading1000();
            }
            else
            {
                sp_DataReceived();
            }

            return true;
        }
        /// <summary>
        /// Stops sampling first, then re-sends the setup for the selected device and restarts
        /// sampling. Every step goes through CWDA. A selection that matches none of the three
        /// strings only stops sampling and still returns true.
        /// </summary>
        private bool refreshConnection()
        {
            WDA_ConnectionManager.Log("Refreshing connection <start>");

            WDA_ConnectionManager.CWDA.StopProbeSampling1000();

            if (UserSettingsService.Settings.SelectedWDA == "WDA 1000 Basic")
            {
                WDA_ConnectionManager.CWDA.SendHeartBeat();
                WDA_ConnectionManager.CWDA.StartProbeSampling1000();
            }
            else if (UserSettingsService.Settings.SelectedWDA == "WDA 2000 Basic")
            {
                WDA_ConnectionManager.CWDA.SendHeartBeat();
                WDA_ConnectionManager.CWDA.SendSetBasicProbe();
                WDA_ConnectionManager.CWDA.StartProbeSampling1000();
            }
            else if (UserSettingsService.Settings.SelectedWDA == "WDA 2000 Enhanced")
            {
                // Only the enhanced path checks the heartbeat reply and can make a refresh fail.
                // The other paths ignore their command results.
                if (WDA_ConnectionManager.CWDA.SendHeartBeat() == false)
                {
                    //since we didn't receive a response return false
                    return false;
                }
                
                WDA_ConnectionManager.CWDA.SendSetEnhancedProbe();
                WDA_ConnectionManager.CWDA.StartEnhProbeSampling();
            }

            WDA_ConnectionManager.Log("Refreshing connection <end>");

            return true;
        }

        /// <summary>
        /// Starts a new measurement run. It resets the peak, and it resets the clock that
        /// GetReading uses to time its refreshes.
        /// </summary>
        public void StartNewReadings()
        {
            peakRead = 0;
            startTime = DateTime.Now;
        }

        /// <summary>
        /// Loads two stored numbers from a registry key under LocalMachine, creating the key with
        /// two random numbers when it is missing, and packs them into m_sSid. A key that exists
        /// without both values returns false and leaves m_sSid unchanged.
        /// </summary>
        public bool GetSid()
        {
            bool nRes = false;
            int a = 0;
            int c = 0;

            Random random = new Random();

            Microsoft.Win32.RegistryKey  registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\EVVAZA\\WDA");

            if(registry == null)
            {
                registry = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\\EVVAZA\\WDA");
                // The product is a long. Casting it to int keeps its low 32 bits, which can be
                // negative, hence the Abs calls.
                a = (int)(random.Next() * System.DateTime.Now.Ticks);
                c = (int)(random.Next() * System.DateTime.Now.Ticks);
                a = Math.Abs(a);
                c = Math.Abs(c);
                registry.SetValue("SID1", a);
                registry.SetValue("SID2", c);
                nRes = true;
            }
            else if ((registry.GetValue("SID1") != null) && (registry.GetValue("SID2") != null))
            {
                a = (int)registry.GetValue("SID1");
                c = (int)registry.GetValue("SID2");
                a = Math.Abs(a);
                c = Math.Abs(c);
                nRes = true;
            }
            Microsoft.Win32.Registry.LocalMachine.Close();
            if (nRes == true)
            {
                // Multiplying by PRIME wraps in int arithmetic in the default unchecked context.
                // After Abs, only bits 0 to 23 of each result are kept, as three bytes with the
                // high byte first.
                a = a * PRIME;
                c = c * PRIME;
                a = Math.Abs(a);
                c = Math.Abs(c);
                m_sSid[0] = (byte)((a >> 16) & 0xFF);
                m_sSid[1] = (byte)((a >> 8) & 0xFF);
                m_sSid[2] = (byte)(a & 0xFF);
                m_sSid[3] = (byte)((c >> 16) & 0xFF);
                m_sSid[4] = (byte)((c >> 8) & 0xFF);
                m_sSid[5] = (byte)(c & 0xFF);
            }
            return nRes;
        }

        /// <summary>
        /// Sends the erase-buffer command, then logs in again with override set, up to five times.
        /// Each attempt spends at least 8 s in pauses and ends with a heartbeat. Returns false only
        /// when an exception escapes. The per-attempt error box appears even when showMessages is
        /// false.
        /// </summary>
        public bool flushBluetoothBuffer(bool showMessages)
        {
            bool success = true;
            try
            {

                if (string.IsNullOrEmpty(UserSettingsService.Settings.SelectedWDA))
                {
                    if(showMessages) System.Windows.Forms.MessageBox.Show("Cannot flush buffer without WDA connection type selected");
                }
                else
                {
                    FWEraseBuffer();

                    string instrument = UserSettingsService.Settings.SelectedWDA;

                    // Only a warning: the method goes on whatever the selected device is.
                    if (UserSettingsService.Settings.SelectedWDA.LastIndexOf("2000") == -1)
                    {
                        WDA_ConnectionManager.Log("WARNING! TVA is not set to the WDA 2000 mode. Currently set as:" + instrument);
                    }
                                        
                    int iPort = Convert.ToInt32(WDA_ConnectionManager.llCommPort);
                    int retryCount = 0;

                    bool connected = false;
                    // The loop ends as soon as a login succeeds. If isConnected is already true on
                    // entry, no login is attempted at all.
                    while (isConnected == false && retryCount < 5 && connected == false)
                    {
                        Thread.Sleep(2000);
                        this.SetCommTraceMode(true);
                        Thread.Sleep(2000);
                        // Reuses the stream this object already holds, with override set, so an
                        // existing pairing on the device is replaced.
                        connected = this.Connect_no_serial_port(this.m_dataStream, true);

                        if (connected == false)
                        {
                            System.Windows.Forms.MessageBox.Show("Comm Error: " + m_nLastError);
                        }

                        Thread.Sleep(2000);

                        WDA_ConnectionManager.CWDA.SendHeartBeat();

                        Thread.Sleep(2000);

                        retryCount++;
                    }

                    if (showMessages) System.Windows.Forms.MessageBox.Show("Bluetooth buffer successfully flushed.");
                }
            }
            catch (Exception oException)
            {
                success = false;
                if (showMessages) System.Windows.Forms.MessageBox.Show("Unable to flush bluetooth buffer. " + oException.ToString());
            }

            return success;
        }
    }
}
