/*
 * Holds one scan reading with its position, fix quality and team, and turns it into text for the
 * CSV files and the generic export. IsExceedance and the private string helpers feed CSV_Data,
 * which joins 18 cells in the order of CSV_Label. CSV_IntegratedData adds the reading type. The
 * generic export header and row split these back into cells and put grid, event and monitoring
 * type in front.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml.Serialization;

namespace SiteFID_Monitor
{
    /// <summary>
    /// One reading of a scan, instantaneous or integrated over an interval, with where and when it
    /// was taken. It is an exceedance when its PPM reaches its exceedance level, which already
    /// holds the background offset. A PPM of double.MinValue means no reading.
    /// </summary>
    public class Measurement
    {
        private string m_ID = string.Empty;
        /// <summary>
        /// Starts as double.MinValue, so a new measurement has no reading until PPM is set;
        /// PPMStringValue then writes Sample.DefaultReadingAsNotAvailable.
        /// </summary>
        private double m_PPM = double.MinValue;
        private string m_Comment = string.Empty;
        private Sample m_Sample = new Sample();

        public string ID
        {
            get { return m_ID; }
            set { m_ID = value; }
        }

        public double PPM
        {
            get { return m_PPM; }
            set { m_PPM = value; }
        }

        public DateTime TimeStamp { get; set; }
        public double Lat { get; set; }
        public double Lon { get; set; }
        public double Elevation { get; set; }
        public double Easting { get; set; }
        public double Northing { get; set; }
        public double BackgroundOffsetPPM { get; set; }
        public double ExceedancePPM { get; set; }
        public string HDOP { get; set; }
        public string VDOP { get; set; }
        public string PDOP { get; set; }
        public string SatellitesUsed { get; set; }
        public string UTC { get; set; }
        public SiteTeam SiteTeam { get; set; }
        public bool UsedAveragedIntegratedReadings { get; set; }

        public string Comment
        {
            get { return m_Comment; }
            // A null comment is stored as empty, so CSV_Data's Replace always has a string to work
            // on.
            set { m_Comment = value ?? string.Empty; }
        }

        public Sample Sample
        {
            get { return m_Sample; }
            set { m_Sample = value; }
        }

        [XmlIgnore]
        public bool IsExceedance
        {
            // The comparison is inclusive: a PPM of 500 against an ExceedancePPM of 500 counts. A
            // missing reading never counts.
            get { return m_PPM != double.MinValue && m_PPM >= ExceedancePPM; }
        }

        [XmlIgnore]
        public string LatitudeStringValue
        {
            // Exactly 0.0 is taken as no fix and written "N/A". Any other value gets six decimals
            // in invariant culture, e.g. 51.5 becomes "51.500000".
            get { return Lat.Equals(0.0) ? "N/A" : Lat.ToString("#0.000000", CultureInfo.InvariantCulture); }
        }

        [XmlIgnore]
        public string LongitudeStringValue
        {
            get { return Lon.Equals(0.0) ? "N/A" : Lon.ToString("#0.000000", CultureInfo.InvariantCulture); }
        }

        private string PPMStringValue
        {
            get { return m_PPM == double.MinValue ? Sample.DefaultReadingAsNotAvailable : m_PPM.ToString("#0.0", CultureInfo.InvariantCulture); }
        }

        private static string StringValue(double value)
        {
            // Three decimals in invariant culture, e.g. 12.3456 becomes "12.346". A value of
            // exactly zero is written "N/A".
            return value.Equals(0.0) ? "N/A" : value.ToString("#0.000", CultureInfo.InvariantCulture);
        }

        /// <summary>Column labels of CSV_Data (instantaneous readings).</summary>
        public static string CSV_Label
        {
            get { return "ID,TIMESTAMP,PPM,BACKGROUND OFFSET PPM,EXCEEDANCE PPM,EXCEEDANCE,NORTHING,EASTING,LAT WGS84,LON WGS84,ELEVATION,PDOP,HDOP,VDOP,SATELLITES,UTC,SITE TEAM,COMMENT"; }
        }

        /// <summary>Column labels of CSV_IntegratedData: CSV_Label and how the interval was reduced.</summary>
        public static string CSV_IntegratedLabel
        {
            get { return CSV_Label + ",READING TYPE"; }
        }

        /// <summary>The fields of CSV_Label. A comma in the comment becomes ';' to keep the columns.</summary>
        [XmlIgnore]
        public string CSV_Data
        {
            get
            {
                // The timestamp uses a 12-hour clock with the AM/PM designator of the current
                // culture, while the numbers use invariant culture. A missing team gives an empty
                // cell. The entries must stay in CSV_Label's order.
                return String.Join(",", new string[] {
                    m_ID, TimeStamp.ToString("yyyy-MM-dd hh:mm:ss tt"), PPMStringValue, BackgroundOffsetPPM.ToString("#0.0", CultureInfo.InvariantCulture),
                    ExceedancePPM.ToString("#0.0", CultureInfo.InvariantCulture), IsExceedance ? "YES" : "NO", StringValue(Northing), StringValue(Easting),
                    LatitudeStringValue, LongitudeStringValue, StringValue(Elevation), PDOP ?? "N/A", HDOP ?? "N/A", VDOP ?? "N/A",
                    SatellitesUsed ?? "N/A", UTC ?? "N/A", SiteTeam == null ? "" : SiteTeam.Name, m_Comment.Replace(',', ';') });
            }
        }

        [XmlIgnore]
        public string CSV_IntegratedData
        {
            // The reading type becomes the last cell, after the comment, matching
            // CSV_IntegratedLabel.
            get { return CSV_Data + "," + (UsedAveragedIntegratedReadings ? "AVERAGE" : "HIGHEST"); }
        }

        /// <summary>GRID ID, EVENT, MONITORING TYPE, then the CSV_IntegratedLabel columns.</summary>
        public static List<string> GetGenericMeasurementExportDataHeader()
        {
            // Splits the label line back into its column names, then puts the three leading
            // columns before the first one.
            List<string> output = new List<string>(CSV_IntegratedLabel.Split(','));
            output.InsertRange(0, new string[] { "GRID ID", "EVENT", "MONITORING TYPE" });
            return output;
        }

        /// <summary>The row of GetGenericMeasurementExportDataHeader.</summary>
        public List<string> GetGenericMeasurementExportDataRow(string monitorType, string eventType, string gridID)
        {
            List<string> output = new List<string>(CSV_IntegratedData.Split(','));
            // The cells are inserted in the order gridID, eventType, monitorType, which matches
            // the header's GRID ID, EVENT, MONITORING TYPE.
            output.InsertRange(0, new string[] { gridID, eventType, monitorType });
            return output;
        }
    }
}
