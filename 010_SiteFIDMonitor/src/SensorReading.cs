using System;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The sensor's latest reading. The sensor counts as connected while its last reading is
    /// younger than ConnectionTimeoutSeconds. Status: 0 not connected, 1 flame out, 2 good,
    /// 3 connected but no reading (double.MinValue) for now.
    /// </summary>
    public class SensorReading
    {
        private const int ConnectionTimeoutSeconds = 10;

        private double m_PPM = double.MinValue;
        private DateTime m_TimeStamp = DateTime.MinValue;

        public double PPM
        {
            get { return m_PPM; }
            set { m_PPM = value; }
        }

        public DateTime TimeStamp
        {
            get { return m_TimeStamp; }
            set { m_TimeStamp = value; }
        }

        public bool IsSensorConnected
        {
            get { return DateTime.Now.Subtract(m_TimeStamp).TotalSeconds < ConnectionTimeoutSeconds; }
        }

        /// <summary>The reading is the flame-out code of the sensor in use.</summary>
        public bool IsSensorFlameOut
        {
            get { return m_PPM == UserSettingsService.Settings.FlameOutCode; }
        }

        public bool IsValid
        {
            get { return Status == 2; }
        }

        public int Status
        {
            get
            {
                if (!IsSensorConnected)
                    return 0;
                if (IsSensorFlameOut)
                    return 1;
                if (m_PPM == double.MinValue)
                    return 3;
                return 2;
            }
        }

        // The position of the reading, as a TVA2020 line gives it.
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        public string Altitude { get; set; }
        public string Resolution { get; set; }
        public string NumSatellites { get; set; }
    }
}
