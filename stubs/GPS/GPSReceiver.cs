// Stand-in for the PFT GPS receiver toolkit (PFTGPSReceiver): a receiver with no device behind it.
// It tracks when told to, holds the DGPS and NTRIP settings it is given, reports no communication
// and no position, and advises its event sinks through SinkList. Its toolkit licence always refuses.
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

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
    public enum DGPSStatusCode { DGPSStatusCode_NoCorrections }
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

        /// <summary>Fetches the caster's source table; with no data connection here it fails.</summary>
        public bool ShowNTRIPServerList(out string serverList)
        {
            serverList = null;
            return false;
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
        private bool m_tracking;

        public GPSReceiver() { m_sinks = new SinkList<IGPSReceiverEvents>(this); }

        public DGPSSettings DGPSSettings { get { return m_dgps; } }
        public DGPSStatusDetails DGPSStatusDetails { get { return m_dgpsStatus; } }

        public bool IsTracking() { return m_tracking; }

        public void StartTracking()
        {
            m_tracking = true;
            m_sinks.Raise(s => s.NewGPSStatus(GPSStatusCode.GPSStatusCode_NoCommunication, "No receiver"));
        }

        public void GetHDOP(out double hdop) { hdop = 0; }
        public void GetPDOP(out double pdop) { pdop = 0; }

        public void GetGPSStatus(out GPSStatusCode code, out string text)
        {
            code = GPSStatusCode.GPSStatusCode_NoCommunication;
            text = "No receiver";
        }

        public void GetDGPSStatus(out DGPSStatusCode code, out string text)
        {
            code = DGPSStatusCode.DGPSStatusCode_NoCorrections;
            text = "No corrections";
        }

        public void GetConstellationInformation(out GPSConstellation constellation) { constellation = new GPSConstellation(); }

        /// <summary>Connects the NTRIP source of DGPSSettings; with no data connection here it fails.</summary>
        public bool ConnectExternalSource()
        {
            m_dgpsStatus.Source = m_dgps.Source;
            m_dgpsStatus.Status = ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected;
            return false;
        }

        public bool DisconnectExternalSource()
        {
            m_dgpsStatus.Status = ExternalSourceStatusCode.ExternalSourceStatusCode_NotConnected;
            return true;
        }

        /// <summary>The toolkit licence stand-in always refuses.</summary>
        public bool ReadLicenseFromString(string license, string password) { return false; }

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
