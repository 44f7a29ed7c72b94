// Stand-in for ENG.GPS.WM, the Windows Mobile GPS intermediate driver wrapper. Fixes come from a
// position file named by the environment variable GPS_POSITIONS_FILE, else gps-positions.txt beside
// the program: one fix a line, "latitude longitude altitude fix hdop vdop pdop satellites" with
// invariant numbers and fix 0 (none), 2 (2D) or 3 (3D). Each GetPosition takes the next line (the
// file repeats) and stamps it with the current UTC time. Lines starting with # are skipped.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace ENG.GPS.WM
{
    public enum FixType { NotAvailable = 0, TwoDimensional = 2, ThreeDimensional = 3 }

    public enum GpsServiceState { Unknown, Off, On, StartingUp, ShuttingDown }

    public class GpsDeviceState
    {
        public GpsDeviceState(GpsServiceState state) { DeviceState = state; }

        public GpsServiceState DeviceState { get; private set; }
    }

    public class GpsDeviceStateChangedEventArgs : EventArgs
    {
        public GpsDeviceStateChangedEventArgs(GpsDeviceState state) { DeviceState = state; }

        public GpsDeviceState DeviceState { get; private set; }
    }

    public delegate void GpsDeviceStateChangedEventHandler(object sender, GpsDeviceStateChangedEventArgs args);

    public class GpsPosition
    {
        public bool TimeValid { get; internal set; }
        public DateTime Time { get; internal set; }
        public bool LatitudeValid { get; internal set; }
        public double Latitude { get; internal set; }
        public bool LongitudeValid { get; internal set; }
        public double Longitude { get; internal set; }
        public bool SeaLevelAltitudeValid { get; internal set; }
        public float SeaLevelAltitude { get; internal set; }
        public FixType PositionFixType { get; internal set; }
        /// <summary>0 no fix, 1 GPS fix.</summary>
        public int PositionFixQuality { get; internal set; }
        public float HorizontalDilutionOfPrecision { get; internal set; }
        public float VerticalDilutionOfPrecision { get; internal set; }
        public float PositionDilutionOfPrecision { get; internal set; }
        public bool SatelliteCountValid { get; internal set; }
        public int SatelliteCount { get; internal set; }
        public int SatellitesInViewCount { get; internal set; }
    }

    public class Gps
    {
        private List<string> m_lines;
        private int m_next;

        public static string PositionsFile
        {
            get
            {
                string path = Environment.GetEnvironmentVariable("GPS_POSITIONS_FILE");
                return string.IsNullOrEmpty(path) ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gps-positions.txt") : path;
            }
        }

        public event GpsDeviceStateChangedEventHandler GpsDeviceStateChanged;

        public bool Opened { get; private set; }

        public void Open()
        {
            m_lines = new List<string>();
            if (File.Exists(PositionsFile))
            {
                foreach (string line in File.ReadAllLines(PositionsFile))
                {
                    if (line.Trim().Length > 0 && !line.TrimStart().StartsWith("#")) { m_lines.Add(line.Trim()); }
                }
            }
            m_next = 0;
            Opened = true;
            RaiseState(m_lines.Count > 0 ? GpsServiceState.On : GpsServiceState.Off);
        }

        public void Close()
        {
            Opened = false;
            RaiseState(GpsServiceState.Off);
        }

        /// <summary>The next fix of the file, or a position without a fix when the file has none.</summary>
        public GpsPosition GetPosition()
        {
            GpsPosition position = new GpsPosition();
            // The time is the local clock's UTC at the moment of the call, not the satellite time
            // that the Windows Mobile GPS driver reports.
            position.Time = DateTime.UtcNow;
            position.TimeValid = true;
            if (!Opened || m_lines.Count == 0) { return position; }

            string[] f = m_lines[m_next].Split(new char[] { ' ', '\t', ',' }, StringSplitOptions.RemoveEmptyEntries);
            m_next = (m_next + 1) % m_lines.Count;
            CultureInfo inv = CultureInfo.InvariantCulture;
            position.Latitude = double.Parse(f[0], inv);
            position.Longitude = double.Parse(f[1], inv);
            position.SeaLevelAltitude = float.Parse(f[2], inv);
            position.PositionFixType = (FixType)int.Parse(f[3], inv);
            bool fix = position.PositionFixType != FixType.NotAvailable;
            position.PositionFixQuality = fix ? 1 : 0;
            position.LatitudeValid = position.LongitudeValid = fix;
            position.SeaLevelAltitudeValid = position.PositionFixType == FixType.ThreeDimensional;
            position.HorizontalDilutionOfPrecision = float.Parse(f[4], inv);
            position.VerticalDilutionOfPrecision = float.Parse(f[5], inv);
            position.PositionDilutionOfPrecision = float.Parse(f[6], inv);
            // Satellites used and satellites in view get the same count here, where the driver
            // reports them separately.
            position.SatelliteCount = position.SatellitesInViewCount = int.Parse(f[7], inv);
            position.SatelliteCountValid = true;
            return position;
        }

        private void RaiseState(GpsServiceState state)
        {
            GpsDeviceStateChangedEventHandler handler = GpsDeviceStateChanged;
            if (handler != null) { handler(this, new GpsDeviceStateChangedEventArgs(new GpsDeviceState(state))); }
        }
    }
}
