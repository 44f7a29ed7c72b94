/*
 * Collects one calibration verification: three precision readings against a calibration gas
 * concentration, and three response-time trials. It turns them into completion flags, status
 * strings, averages and threshold checks. Setting CalGasPPM pushes the target into all three
 * precision measurements. The average of their actual readings, scaled by the accuracy setting,
 * becomes the target PPM for the response-time trials, which workflow jobs pick through
 * CurrentMeasurementIndex. ExportToCSV writes the summary, the precision rows and the
 * response-time rows to a timestamped CSV file in the calibration verification directory.
 */
using System;
using System.IO;
using System.Text;
using Norlanor;

namespace SiteFID_Monitor
{
    public class CalibrationSummary
    {
        #region CONSTANTS
        public const string LBL_MONITOR_TYPE = "MONITORING TYPE";
        public const string LINEPREFIX_SUMMARY = "VERIFICATION SUMMARY";

        public const string LBL_FILE_NAME = "FILE NAME";
        public const string LBL_FILE_SAVE_TIME = "FILE SAVE TIME";
        public const string LBL_OPERATOR_NAME = "OPERATOR NAME";
        public const string LBL_FID_ID = "INSTRUMENT ID";

        public const string LBL_CAL_PRECISION_THRESHOLD = "CALIBRATION PRECISION THRESHOLD (%)";
        public const string LBL_CAL_RESPONSETIME_THRESHOLD = "RESPONSE TIME THRESHOLD (SECONDS)";

        public const string LBL_SUMMARY_VALUES = "SUMMARY VALUES";
        public const string LBL_AVG_PRECISION = "AVG PRECISION (%)";
        public const string LBL_AVG_RESPONSETIME = "AVG RESPONSE TIME (SECONDS)";

        public const string LBL_PRECISION_BREAKDOWN = "PRECISION BREAKDOWN";
        public const string LBL_READING_NUMBER = "READING NUMBER";
        public const string LBL_WITHIN_THRESHOLD = "WITHIN THRESHOLD";

        public const string LBL_RESPONSETIME_BREAKDOWN = "RESPONSE TIME BREAKDOWN";
        #endregion

        #region PRIVATE
        private string m_CalGasSerialNumber = null;

        private double m_CalGasPPM;
        private string m_CalGasType;

        /// <summary>
        /// Three fixed precision slots; IsPrecisionComplete and the status strings need all three
        /// of them complete.
        /// </summary>
        private CalibrationPrecisionMeasurement m_precision1 = null;
        private CalibrationPrecisionMeasurement m_precision2 = null;
        private CalibrationPrecisionMeasurement m_precision3 = null;
        private TempCalibrationPrecisionMeasurement m_TempPrecision = null;

        /// <summary>
        /// Response-time limit in seconds, taken from user settings in the constructor.
        /// </summary>
        private int m_responseTimeThreshold;
        private ResponseTimeMeasurement m_responseTime1 = null;
        private ResponseTimeMeasurement m_responseTime2 = null;
        private ResponseTimeMeasurement m_responseTime3 = null;

        /// <summary>
        /// 1-based number of the trial being run; StartResponseTimeJob maps 1, 2 and 3 to
        /// ResponseTime1, ResponseTime2 and ResponseTime3.
        /// </summary>
        private int m_currentMeasurementIndex;
        #endregion

        public CalibrationSummary()
        {
            // The six measurements must exist before CalGasPPM is assigned below, because its
            // setter writes TargetPPM into the three precision objects.
            m_precision1 = new CalibrationPrecisionMeasurement();
            m_precision2 = new CalibrationPrecisionMeasurement();
            m_precision3 = new CalibrationPrecisionMeasurement();

            m_responseTime1 = new ResponseTimeMeasurement();
            m_responseTime2 = new ResponseTimeMeasurement();
            m_responseTime3 = new ResponseTimeMeasurement();

            // Copied once here, so later changes to the user setting do not reach this instance
            // unless ResponseTimeThreshold is set.
            m_responseTimeThreshold = UserSettingsService.Settings.ResponseTime_Threshold_Seconds;

            // The default 500 ppm also becomes the target of each precision reading through the
            // setter.
            CalGasPPM = 500;
            CalGasType = "CH4 (Methane)";
        }

        /// <summary>
        /// calculated value based on measurements
        /// </summary>
        public bool IsComplete { get { return (IsPrecisionComplete && IsResponseTimeComplete); } }
        public bool IsPrecisionComplete { get { return (m_precision1.IsComplete && m_precision2.IsComplete && m_precision3.IsComplete); } }

        public double TotalPrecisionDifferencePct
        {
            get
            {
                double totalReadings = 0;
                double totalTargets = 0;

                // Returns a signed fraction, not a percentage. Readings of 520, 530 and 510
                // against a 500 target each give totals of 1560 and 1500, so the result is (1560 -
                // 1500) / 1500 = 0.04.
                totalReadings = m_precision1.ActualPPM + m_precision2.ActualPPM + m_precision3.ActualPPM;
                totalTargets = m_precision1.TargetPPM + m_precision2.TargetPPM + m_precision3.TargetPPM;

                // When the total target is not positive, 1 is returned, so any threshold up to 1
                // reports the precision as above threshold.
                if (totalTargets > 0) return ((totalReadings - totalTargets)/totalTargets );
                else return 1;
            }
        }

        public bool IsPrecisionAboveThreshold
        {
            get
            {
                // The fraction is compared to the setting as is, with no scaling by 100, and a
                // value equal to the threshold counts as above it.
                return (Math.Abs(TotalPrecisionDifferencePct) >= UserSettingsService.Settings.CalibrationPrecision_Threshold_Pct);
            }
        }

        [System.Xml.Serialization.XmlIgnore]
        public string PrecisionStatus 
        { 
            get
            {
                // The "+0%;-0%" format multiplies by 100 and rounds, so 0.04 shows as "+4%" and
                // -0.012 as "-1%".
                if (IsPrecisionComplete) return CultureManager.GetString("MSG.Complete") + ":  " + TotalPrecisionDifferencePct.ToString("+0%;-0%");
                else
                {
                    // While incomplete, the status shows how many of the three readings are done,
                    // for example "2 / 3".
                    int complete = 0;
                    if (m_precision1.IsComplete) complete++;
                    if (m_precision2.IsComplete) complete++;
                    if (m_precision3.IsComplete) complete++;

                    return complete.ToString() + " / 3";
                }
            }
        }

        public CalibrationPrecisionMeasurement Precision1 { get { return m_precision1; } }
        public CalibrationPrecisionMeasurement Precision2 { get { return m_precision2; } }
        public CalibrationPrecisionMeasurement Precision3 { get { return m_precision3; } }
        public TempCalibrationPrecisionMeasurement TempPrecision
        {
            get
            {
                // Created on first use; TargetPPM is refreshed from CalGasPPM on every read, so a
                // changed gas concentration is reflected.
                if (m_TempPrecision == null) m_TempPrecision = new TempCalibrationPrecisionMeasurement();
                m_TempPrecision.TargetPPM = CalGasPPM;
                return m_TempPrecision;
            }
        }

        /// <summary>
        /// calculated value based on measurements
        /// </summary>
        public string ResponseTimeStatus
        {
            get
            {   
                // Shown with one decimal place, so an average of 12.345 seconds appears as "12.3".
                if (IsResponseTimeComplete) return CultureManager.GetString("MSG.Complete") + ":  " + this.AverageResponseTime.ToString("#0.0");
                else
                {
                    int complete = 0;
                    if (m_responseTime1.IsComplete) complete++;
                    if (m_responseTime2.IsComplete) complete++;
                    if (m_responseTime3.IsComplete) complete++;

                    return complete.ToString() + " / 3";
                }
            }
        }

        /// <summary>
        /// calculated based on average measurement of precision test
        /// </summary>
        public double TargetResponseTimePPM
        {
            // Example: readings of 480, 500 and 520 average 500, and with an accuracy setting of
            // 0.9 the target is 450. Until all three precision readings are complete, -1 is
            // returned, and that value still reaches StartResponseTimeJob and the CSV response
            // rows.
            get
            {
                // average of the 3 measurements from the precision test
                if (IsPrecisionComplete) return ((m_precision1.ActualPPM + m_precision2.ActualPPM + m_precision3.ActualPPM) / 3.0) * UserSettingsService.Settings.AccuracyLevel_Pct;
                else return -1;
            }
        }

        public ResponseTimeMeasurement ResponseTime1 { get { return m_responseTime1; } }
        public ResponseTimeMeasurement ResponseTime2 { get { return m_responseTime2; } }
        public ResponseTimeMeasurement ResponseTime3 { get { return m_responseTime3; } }

        /// <summary>
        /// Seconds; IsResponseTimeAboveThreshold compares AverageResponseTime to it with &gt;=, so
        /// an equal average counts as above.
        /// </summary>
        public int ResponseTimeThreshold
        {
            get { return m_responseTimeThreshold; }
            set { m_responseTimeThreshold = value; }
        }

        /// <summary>
        /// calculated valued based on measurements
        /// </summary>
        public bool IsResponseTimeComplete { get { return (m_responseTime1.IsComplete && m_responseTime2.IsComplete && m_responseTime3.IsComplete); } }
        /// <summary>
        /// calculated value based on measurements
        /// </summary>
        public double AverageResponseTime { get { return ((m_responseTime1.ActualTime + m_responseTime2.ActualTime + m_responseTime3.ActualTime) / 3.0); } }

        /// <summary>
        /// calculated value based on measurements
        /// </summary>
        public bool IsResponseTimeAboveThreshold { get { return (AverageResponseTime >= m_responseTimeThreshold); } }

        /// <summary>
        /// Read by StartResponseTimeJob, which handles only the values 1, 2 and 3.
        /// </summary>
        public int CurrentMeasurementIndex
        {
            get { return m_currentMeasurementIndex; }
            set { m_currentMeasurementIndex = value; }
        }

        public string CalGasSerialNumber
        {
            get { return m_CalGasSerialNumber; }
            set { m_CalGasSerialNumber = value; }
        }

        public double CalGasPPM
        {
            get { return m_CalGasPPM; }
            set
            {
                // Keeps the three precision targets equal to the gas concentration; TempPrecision
                // picks up the new value on its next read.
                m_CalGasPPM = value;
                m_precision1.TargetPPM = value;
                m_precision2.TargetPPM = value;
                m_precision3.TargetPPM = value;
            }
        }

        public string CalGasType
        {
            get { return m_CalGasType; }
            set { m_CalGasType = value; }
        }

        /// <summary>
        /// Each read creates the calibration verification directory if it is missing.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public static string ExportFileDirectory
        {
            get
            {
                string val = null;
                val = SiteMasterData.CalibrationVerificationDirectory;
                if (!Directory.Exists(val))
                {
                    Directory.CreateDirectory(val);
                }
                return val;
            }
        }

        public static string ExportFilePrefix(string FIDid)
        {
            // Spaces are removed from the id, so "AB CD" becomes "VERIFICATION_ABCD_".
            return ("VERIFICATION_" + FIDid.Replace(" ","")+ "_");
        }

        public void ExportToCSV(bool IncludeLabels)
        {
            string fileDirectory = null;
            string filename = null;

            StringBuilder buffer = new StringBuilder();
            #region SETUP FILE PATH STRINGS
            fileDirectory = ExportFileDirectory;
            fileDirectory += Path.DirectorySeparatorChar;
            // The name uses the sensor Bluetooth address setting and the time to the minute. A
            // second export within the same minute replaces the first file, because the writer
            // below opens with append set to false.
            filename = ExportFilePrefix(UserSettingsService.Settings.SensorBTAddress) + DateTime.Now.ToString("yyyy_MM_dd_HH_mm") + ".csv";
            #endregion

            // With IncludeLabels false, only data rows are written, but the blank separator lines
            // stay, so the three sections keep the same layout.
            if (IncludeLabels)
            {
                buffer.AppendLine(CSV_SummaryLabel);
            }

            buffer.AppendLine(CSV_SummaryData);
            buffer.AppendLine();

            if (IncludeLabels)
            {
                buffer.AppendLine(CalibrationPrecisionMeasurement.CSV_Label);
            }

            // Each precision row gets the gas serial number and type; the response rows below also
            // get the gas PPM and the derived target PPM.
            buffer.AppendLine(Precision1.CSV_Data(CalGasSerialNumber, CalGasType));
            buffer.AppendLine(Precision2.CSV_Data(CalGasSerialNumber, CalGasType));
            buffer.AppendLine(Precision3.CSV_Data(CalGasSerialNumber, CalGasType));
            buffer.AppendLine();

            if (IncludeLabels)
            {
                buffer.AppendLine(ResponseTimeMeasurement.CSV_Label);
            }

            buffer.AppendLine(ResponseTime1.CSV_Data(CalGasSerialNumber, CalGasType, CalGasPPM, TargetResponseTimePPM));
            buffer.AppendLine(ResponseTime2.CSV_Data(CalGasSerialNumber, CalGasType, CalGasPPM, TargetResponseTimePPM));
            buffer.AppendLine(ResponseTime3.CSV_Data(CalGasSerialNumber, CalGasType, CalGasPPM, TargetResponseTimePPM));

            StreamWriter writer = null;
            // The whole text is built in memory first and written in one call; an existing file
            // with the same name is overwritten.
            writer = new StreamWriter(fileDirectory + filename, false);
            writer.Write(buffer.ToString());
            writer.Close();

        }

        /// <summary>
        /// The column order here must match CSV_SummaryData.
        /// </summary>
        public string CSV_SummaryLabel
        {
            get
            {
                return (string.Format("{0},{1},{2},{3},{4},{5}",
                    LBL_MONITOR_TYPE,
                    LBL_OPERATOR_NAME,
                    LBL_FID_ID,
                    LBL_FILE_SAVE_TIME,
                    LBL_AVG_PRECISION,
                    LBL_AVG_RESPONSETIME
                    ));
            }
        }

        public string CSV_SummaryData
        {
            get
            {
                // The save time is read when this property is evaluated, so it can differ by
                // seconds from the minute in the file name. Precision is written as a percentage
                // with one decimal, so 0.04 becomes "4.0".
                return (string.Format("{0},{1},{2},{3},{4},{5}",
                     LINEPREFIX_SUMMARY,
                     FIDService.OperatorNameFirst,
                     UserSettingsService.Settings.SensorBTAddress,
                     DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                     (TotalPrecisionDifferencePct * 100).ToString("#0.0"),
                     AverageResponseTime.ToString("#0.0")

                    ));
            }
        }
   }
}
