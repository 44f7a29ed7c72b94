/*
 * Holds one recorded GPS position (latitude/longitude, northing/easting, timestamp, DOP values,
 * satellite count, UTC and start/stop flags) and turns it into CSV text for export. The raw
 * doubles and strings are plain properties. The [XmlIgnore] string views format the coordinates
 * for display and export. CSV_Data builds an 11-field row in the same order as CSV_Label.
 * GetExportDataHeader and GetExportDataRow split those two strings and prepend the same three
 * columns, so header and rows line up.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml.Serialization;
using System.Globalization;

namespace SiteFID_Monitor
{
    public class PositionBreadcrumb
    {
        #region Member
        private double m_Lat;
        private double m_Lon;
        private double m_Northing;
        private double m_Easting;
        private DateTime m_TimeStamp;
        private bool m_IsStartPoint;
        private bool m_IsStopPoint;
        #endregion

        #region Properties
        public DateTime TimeStamp
        {
            get { return m_TimeStamp; }
            set { m_TimeStamp = value; }
        }

        public double Lat
        {
            get { return m_Lat; }
            set { m_Lat = value; }
        }
        [XmlIgnore]
        public string LatitudeStringValue
        {
            get
            {
                // Zero counts as no value: 0.0 gives "N/A", while 47.5 gives "47.500000", with six
                // decimals and a dot separator whatever the current culture.
                if (!m_Lat.Equals(0.0))
                {
                    return m_Lat.ToString("#0.000000", CultureInfo.InvariantCulture);
                }
                else { return "N/A"; }
            }
        }
        public double Lon
        {
            get { return m_Lon; }
            set { m_Lon = value; }
        }
        [XmlIgnore]
        public string LongitudeStringValue
        {
            get
            {
                // Same rule as latitude, so a genuine zero longitude also prints as N/A.
                if (!m_Lon.Equals(0.0))
                {
                    return m_Lon.ToString("#0.000000", CultureInfo.InvariantCulture);
                }
                else { return "N/A"; }
            }
        }
        public double Northing
        {
            get { return m_Northing; }
            set { m_Northing = value; }
        }
        [XmlIgnore]
        public string NorthingStringValue
        {
            get
            {
                // Uses the same six-decimal format as the geographic values; for example 5123456.5
                // gives "5123456.500000".
                if (!m_Northing.Equals(0.0))
                {
                    return m_Northing.ToString("#0.000000", CultureInfo.InvariantCulture);
                }
                else { return "N/A"; }
            }
        }
        public double Easting
        {
            get { return m_Easting; }
            set { m_Easting = value; }
        }
        [XmlIgnore]
        public string EastingStringValue
        {
            get
            {
                if (!m_Easting.Equals(0.0))
                {
                    return m_Easting.ToString("#0.000000", CultureInfo.InvariantCulture);
                }
                else { return "N/A"; }
            }
        }
        public bool IsStartPoint
        {
            get { return m_IsStartPoint; }
            set { m_IsStartPoint = value; }
        }
        public bool IsStopPoint
        {
            get { return m_IsStopPoint; }
            set { m_IsStopPoint = value; }
        }
        public string HDOP
        {
            get { return m_HDOP; }
            set { m_HDOP = value; }
        }
        public string VDOP
        {
            get { return m_VDOP; }
            set { m_VDOP = value; }
        }
        public string PDOP
        {
            get { return m_PDOP; }
            set { m_PDOP = value; }
        }
        public string SatellitesUsed
        {
            get { return m_SatellitesUsed; }
            set { m_SatellitesUsed = value; }
        }
        public string UTC
        {
            get { return m_UTC; }
            set { m_UTC = value; }
        }


        public object StartStopStatus
        {
            get
            {
                // Start takes precedence when both flags are set. A point with neither flag gives
                // an empty string, which leaves the Point Type column empty.
                if (m_IsStartPoint)
                    return "Start Point";
                else if (m_IsStopPoint)
                    return "Stop Point";
                else
                    return string.Empty;
            }
        }


        /// <summary>
        /// Because these default to "N/A", unset DOP, satellite and UTC values export as N/A rather
        /// than empty.
        /// </summary>
        private string m_HDOP = "N/A";
        private string m_VDOP = "N/A";
        private string m_PDOP = "N/A";
        private string m_SatellitesUsed = "N/A";
        private string m_UTC = "N/A";
        #endregion

        public static string CSV_Label
        {
            // Eleven columns; CSV_Data must keep the same count and order.
            get { return "TIMESTAMP,NORTHING,EASTING,LAT WGS84,LON WGS84,Point Type,PDOP,HDOP,VDOP,SATELLITES,UTC"; }
        }

        /// <summary>
        /// Headers for the position list, including operator name and instrument ID.
        /// </summary>
        static public string CSV_PositionLabel2
        {
            // Sixteen columns in a different order from GetExportDataHeader, including site,
            // operator and instrument columns that this class does not fill.
            get { return "MONITORING TYPE,SITE NAME,GRID ID,TIMESTAMP,NORTHING,EASTING,LAT WGS84,LON WGS84,Point Type,PDOP,HDOP,VDOP,SATELLITES,UTC,OPERATOR NAME,INSTRUMENT ID"; }
        }

        public string CSV_Data
        {
            // The timestamp uses a 12-hour clock with the current culture's AM/PM designator, so
            // 14:05:09 prints as 02:05:09 PM. Values are joined with bare commas and no quoting.
            get { return String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10}",
                 TimeStamp.ToString("yyyy-MM-dd hh:mm:ss tt"), NorthingStringValue, EastingStringValue, 
                 LatitudeStringValue, LongitudeStringValue, StartStopStatus, PDOP, 
                 HDOP, VDOP, SatellitesUsed, UTC); }
        }


        /// <summary>
        /// Returns the export column headers as a list of strings.
        /// </summary>
        /// <returns></returns>
        internal static List<string> GetExportDataHeader()
        {
            string[] pbArray = CSV_Label.Split(',');
            List<string> output = new List<string>(pbArray);
            // Each Insert goes to index 0, so the last one inserted ends up first. The header
            // therefore starts GRID ID, EVENT, MONITORING TYPE, followed by the 11 CSV_Label
            // columns, 14 in all.
            output.Insert(0, "MONITORING TYPE");
            output.Insert(0, "EVENT");
            output.Insert(0, "GRID ID");
            return output;
        }

        internal List<string> GetExportDataRow(string monitorType, string eventType, string gridID)
        {
            try
            {
                // The row keeps 14 entries only while no field contains a comma. A comma inside,
                // say, the UTC string would add entries and shift the row against the header.
                string[] pbArray = CSV_Data.Split(',');
                List<string> output = new List<string>(pbArray);
                // The reversed insert order puts gridID, eventType and monitorType first, matching
                // GetExportDataHeader.
                output.Insert(0, monitorType);
                output.Insert(0, eventType);
                output.Insert(0, gridID);
                return output;
            }
            catch (OutOfMemoryException)
            {
                // Any failure yields null instead of a row, so callers must check for null. On
                // OutOfMemoryException a garbage collection is forced first.
                GC.Collect();
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }


    }
}
