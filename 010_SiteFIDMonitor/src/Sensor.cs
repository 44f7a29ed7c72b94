/*
 * Holds a sensor's ID and serial number, which default to "N/A" and "0000" until set, alongside
 * string constants that name device models.
 */
using System;

namespace SiteFID_Monitor
{
    public class Sensor
    {


        public const string Device_SiteFID = "SiteFID";
        public const string Device_TVA = "TVA1000";
        public const string Device_TVA2020 = "TVA2020";
        public const string Device_IRwin = "IRwin";

        private String m_id = "N/A";
        private String m_serialNumber = "0000";

        public Sensor()
        {

        }

        public string SensorID
        {
            get { return m_id; }
            set { m_id = value; }
        }

        public string SensorSerialNum
        {
            get { return m_serialNumber; }
            set { m_serialNumber = value; }
        }
    }
}
