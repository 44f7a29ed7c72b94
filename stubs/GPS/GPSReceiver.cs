// Stand-in for the PFT GPS receiver toolkit (PFTGPSReceiver). Tracking reads the fixes of the
// position file of the ENG.GPS.WM stand-in, one a second, and reports them to its event sinks
// (advised through SinkList) and to an attached SSF writer. The external correction source is an
// NTRIP caster at ExternalInternetSettings.URL and PortID: its source table gives the mount
// points, and while its stream runs the fixes count as real-time corrected. The estimated accuracy
// is the HDOP times 3 m, or times 0.3 m when corrected. Its toolkit licence always refuses.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using System.Threading;
using ENG.GPS.WM;

namespace PFTGPSReceiver
{
    public enum GPSStatusCode { GPSStatusCode_Ok, GPSStatusCode_NoCommunication, GPSStatusCode_NotDeltaCorrected }
    public enum GPSSolutionType { GPSSolutionType_Invalid, GPSSolutionType_Autonomous, GPSSolutionType_CodeCorrected, GPSSolutionType_RealTimeFloat, GPSSolutionType_RealTimeFixed }
    public enum DGPSSourceType { DGPSSourceType_None, DGPSSourceType_ExternalInternet }
    public enum ExternalSourceStatusCode { ExternalSourceStatusCode_NotConnected, ExternalSourceStatusCode_Connecting, ExternalSourceStatusCode_Streaming }
    public enum SourceBaseType { SourceBaseType_SingleBase, SourceBaseType_VRS }
    public enum InternetServerType { InternetServerType_NTRIP }
    public enum LicenseStatusCode { LicenseStatusCode_NotLicensed }
    public enum AntennaStatusCode { AntennaStatusCode_Unknown }
    public enum BatteryLevel { BatteryLevel_Unknown }
    public enum DGPSStatusSource { DGPSStatusSource_None }
    public enum DGPSStatusCode { DGPSStatusCode_NoCorrections, DGPSStatusCode_Corrected }
    public enum GPSReceiverErrorCode { GPSReceiverErrorCode_NoError }
    public enum CarrierStatusCode { CarrierStatusCode_NoCarrier }

    public class GPSConstellation
    {
        public int NumberOfSatellitesInList { get; internal set; }
    }

    public class GPSPosition
    {
        public DateTime GPSTime { get; internal set; }
        public double Latitude { get; internal set; }
        public double Longitude { get; internal set; }
        public double Altitude { get; internal set; }
        public double EstimatedAccuracy { get; internal set; }
        public GPSSolutionType SolutionType { get; internal set; }
        public int NumberOfSatellites { get; internal set; }
    }

    public class ExternalInternetSettings
    {
        public SourceBaseType SourceBase { get; set; }
        public InternetServerType ServerType { get; set; }
        public int PortID { get; set; }
        public string URL { get; set; }
        public string UserID { get; set; }
        public string Password { get; set; }
        public string NTRIPServerName { get; set; }

        /// <summary>Fetches the caster's source table; the first mount point becomes NTRIPServerName.
        /// False when the caster can't be reached or lists none.</summary>
        public bool ShowNTRIPServerList(out string serverList)
        {
            serverList = null;
            List<string> mounts = new List<string>();
            try
            {
                using (TcpClient client = new TcpClient(URL, PortID))
                {
                    StreamReader reader = Request(client, "/");
                    string line;
                    while ((line = reader.ReadLine()) != null && line != "ENDSOURCETABLE")
                    {
                        if (line.StartsWith("STR;"))
                            mounts.Add(line.Split(';')[1]);
                    }
                }
            }
            catch (Exception)
            {
                return false;
            }
            if (mounts.Count == 0)
                return false;
            serverList = string.Join(";", mounts.ToArray());
            NTRIPServerName = mounts[0];
            return true;
        }

        /// <summary>Sends an NTRIP request for the path with the user's credentials.</summary>
        internal StreamReader Request(TcpClient client, string path)
        {
            NetworkStream stream = client.GetStream();
            string credentials = Convert.ToBase64String(Encoding.ASCII.GetBytes(UserID + ":" + Password));
            byte[] request = Encoding.ASCII.GetBytes("GET " + path + " HTTP/1.0\r\nUser-Agent: NTRIP PFTGPSReceiver\r\nAuthorization: Basic " + credentials + "\r\n\r\n");
            stream.Write(request, 0, request.Length);
            return new StreamReader(stream, Encoding.ASCII);
        }
    }

    public class DGPSSettings
    {
        private readonly ExternalInternetSettings m_internet = new ExternalInternetSettings();

        public DGPSSourceType Source { get; set; }
        public int RTCMAgeLimit { get; set; }
        public ExternalInternetSettings ExternalInternetSettings { get { return m_internet; } }
    }

    public class DGPSStatusDetails
    {
        internal ExternalSourceStatusCode Status;
        internal DGPSSourceType Source;

        public void GetExternalSourceStatus(out DGPSSourceType source, out ExternalSourceStatusCode status)
        {
            source = Source;
            status = Status;
        }
    }

    [Guid("6A1B6F38-2C5E-4D0B-9A55-0B8D4C2E7A01")]
    public interface IGPSReceiverEvents
    {
        void NewAntennaStatus(AntennaStatusCode StatusCode, string StatusString);
        void NewBatteryLevel(BatteryLevel Level, double Voltage, double PercentageRemaining);
        void NewConstellationInformation(GPSConstellation Constellation);
        void NewCourseAndSpeed(double Course, double Speed);
        void NewDGPSSource(DGPSStatusSource SourceType, string SourceString);
        void NewDGPSStatus(DGPSStatusCode StatusCode, string StatusString);
        void NewError(GPSReceiverErrorCode ErrorCode, string ErrorString);
        void NewExternalSourceStatus(DGPSSourceType Source, ExternalSourceStatusCode SourceStatusCode);
        void NewGPSStatus(GPSStatusCode StatusCode, string StatusString);
        void NewHDOP(double HDOP);
        void NewPDOP(double PDOP);
        void NewPosition(GPSPosition Position);
    }

    public class GPSReceiver : IConnectionPointContainer
    {
        private readonly SinkList<IGPSReceiverEvents> m_sinks;
        private readonly DGPSSettings m_dgps = new DGPSSettings();
        private readonly DGPSStatusDetails m_dgpsStatus = new DGPSStatusDetails();
        private volatile bool m_tracking;
        private Gps m_source;
        private GpsPosition m_fix;
        private TcpClient m_caster;

        public GPSReceiver() { m_sinks = new SinkList<IGPSReceiverEvents>(this); }

        /// <summary>Each position tracked, for an attached SSF writer.</summary>
        internal event Action<GPSPosition> PositionTracked;

        public DGPSSettings DGPSSettings { get { return m_dgps; } }
        public DGPSStatusDetails DGPSStatusDetails { get { return m_dgpsStatus; } }

        public bool IsTracking() { return m_tracking; }

        public void StartTracking()
        {
            if (m_tracking)
                return;
            m_source = new Gps();
            m_source.Open();
            m_tracking = true;
            new Thread(Track) { IsBackground = true, Name = "GPSReceiver tracking" }.Start();
        }

        private void Track()
        {
            while (m_tracking)
            {
                GpsPosition fix = m_source.GetPosition();
                m_fix = fix;
                GPSStatusCode status;
                string text;
                GetGPSStatus(out status, out text);
                // Antenna, battery, course and speed, DGPS source and error events are never
                // raised here, unlike the toolkit, which can report them from the receiver.
                m_sinks.Raise(s => s.NewGPSStatus(status, text));
                if (fix.LatitudeValid)
                {
                    GPSPosition position = new GPSPosition();
                    position.GPSTime = fix.Time;
                    position.Latitude = fix.Latitude;
                    position.Longitude = fix.Longitude;
                    position.Altitude = fix.SeaLevelAltitude;
                    position.NumberOfSatellites = fix.SatelliteCount;
                    // Only Autonomous or RealTimeFloat comes out here, chosen by whether the
                    // correction stream is running, where the toolkit takes the solution type from
                    // the receiver and can also report code-corrected or real-time fixed
                    // solutions.
                    position.SolutionType = Corrected ? GPSSolutionType.GPSSolutionType_RealTimeFloat : GPSSolutionType.GPSSolutionType_Autonomous;
                    position.EstimatedAccuracy = fix.HorizontalDilutionOfPrecision * (Corrected ? 0.3 : 3.0);
                    m_sinks.Raise(s => s.NewHDOP(fix.HorizontalDilutionOfPrecision));
                    m_sinks.Raise(s => s.NewPDOP(fix.PositionDilutionOfPrecision));
                    m_sinks.Raise(s => s.NewPosition(position));
                    Action<GPSPosition> tracked = PositionTracked;
                    if (tracked != null)
                        tracked(position);
                }
                Thread.Sleep(1000);
            }
        }

        private bool Corrected
        {
            get { return m_dgpsStatus.Status == ExternalSourceStatusCode.ExternalSourceStatusCode_Streaming; }
        }

        public void GetHDOP(out double hdop) { hdop = m_fix == null ? 0 : m_fix.HorizontalDilutionOfPrecision; }
        public void GetPDOP(out double pdop) { pdop = m_fix == null ? 0 : m_fix.PositionDilutionOfPrecision; }

        /// <summary>Ok while fixes come; NoCommunication with no position file or when not tracking.</summary>
        public void GetGPSStatus(out GPSStatusCode code, out string text)
        {
            if (m_tracking && m_fix != null && m_fix.PositionFixType != FixType.NotAvailable)
            {
                code = GPSStatusCode.GPSStatusCode_Ok;
                text = "OK";
            }
            else
            {
                code = GPSStatusCode.GPSStatusCode_NoCommunication;
                text = "No fix from the receiver";
            }
        }

        public void GetDGPSStatus(out DGPSStatusCode code, out string text)
        {
            code = Corrected ? DGPSStatusCode.DGPSStatusCode_Corrected : DGPSStatusCode.DGPSStatusCode_NoCorrections;
            text = Corrected ? "Corrections from " + m_dgps.ExternalInternetSettings.NTRIPServerName : "No corrections";
        }

        public void GetConstellationInformation(out GPSConstellation constellation)
        {
            constellation = new GPSConstellation();
            constellation.NumberOfSatellitesInList = m_fix == null ? 0 : m_fix.SatellitesInViewCount;
        }

        /// <summary>Connects to the caster's mount point NTRIPServerName and reads its stream;
        /// false when the caster refuses or can't be reached.</summary>
        public bool ConnectExternalSource()
        {
            DisconnectExternalSource();
            ExternalInternetSettings internet = m_dgps.ExternalInternetSettings;
            m_dgpsStatus.Source = DGPSSourceType.DGPSSourceType_ExternalInternet;
            try
            {
                m_caster = new TcpClient(internet.URL, internet.PortID);
                StreamReader reader = internet.Request(m_caster, "/" + internet.NTRIPServerName);
                string answer = reader.ReadLine();
                if (answer == null || !answer.StartsWith("ICY 200"))
                {
                    DisconnectExternalSource();
                    return false;
                }
                SetSourceStatus(ExternalSourceStatusCode.ExternalSourceStatusCode_Streaming);
                TcpClient caster = m_caster;
                new Thread(() => ReadCorrections(caster, reader)) { IsBackground = true, Name = "NTRIP corrections" }.Start();
                return true;
            }
            catch (Exception)
            {
                DisconnectExternalSource();
                return false;
            }
        }

        private void ReadCorrections(TcpClient caster, StreamReader reader)
        {
            char[] buffer = new char[512];
            try
            {
                // The correction data is read and thrown away, so nothing of it reaches the
                // positions, which count as corrected only through the Streaming status; the
                // toolkit passes the corrections on to the receiver.
                while (reader.Read(buffer, 0, buffer.Length) > 0) { }
            }
            catch (Exception)
            {
            }
            if (object.ReferenceEquals(caster, m_caster))
                SetSourceStatus(ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected);
        }

        private void SetSourceStatus(ExternalSourceStatusCode status)
        {
            m_dgpsStatus.Status = status;
            m_sinks.Raise(s => s.NewExternalSourceStatus(m_dgpsStatus.Source, status));
        }

        public bool DisconnectExternalSource()
        {
            if (m_caster != null)
            {
                m_caster.Close();
                m_caster = null;
            }
            m_dgpsStatus.Status = ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected;
            return true;
        }

        /// <summary>The toolkit licence stand-in always refuses.</summary>
        public bool ReadLicenseFromString(string license, string password) { return false; }

        /// <summary>
        /// These values are fixed here and no licence is ever loaded, where the toolkit reports the
        /// state of the licence it has read.
        /// </summary>
        public void GetLicenseStatus(out LicenseStatusCode status, out string serialNumber, out string expiryDate, out string licenseName, out int required)
        {
            status = LicenseStatusCode.LicenseStatusCode_NotLicensed;
            serialNumber = string.Empty;
            expiryDate = string.Empty;
            licenseName = string.Empty;
            required = 0;
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { m_sinks.Find(ref riid, out ppCP); }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }
    }

    public static class AuthorizationHelper
    {
        /// <summary>Hands the key on as given; the receiver's licence check refuses it.</summary>
        public static string GenerateAuthorizationString(string key) { return key; }
    }
}
