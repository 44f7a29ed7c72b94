/*
 * Holds one response-time result and writes it as a CSV row whose columns follow CSV_Label. The
 * gas, read-time and FID column names come from CalibrationPrecisionMeasurement, so both kinds of
 * row share labels. The calibration gas details and the target are not stored here: the caller
 * passes them in for each row.
 */
using System;

namespace SiteFID_Monitor
{
    /// <summary>
    /// One of the three response-time measurements of a calibration: the seconds the sensor took
    /// to reach the target reading from StartingPPM.
    /// </summary>
    public class ResponseTimeMeasurement
    {
        /// <summary>
        /// Whole seconds, written to the RESPONSE TIME SECONDS column as they are.
        /// </summary>
        private int m_ActualTime;
        private bool m_IsComplete;
        private DateTime m_ReadTime;
        private double m_StartingPPM;

        public int ActualTime
        {
            get { return m_ActualTime; }
            set { m_ActualTime = value; }
        }

        public bool IsComplete
        {
            get { return m_IsComplete; }
            set { m_IsComplete = value; }
        }

        public DateTime ReadTime
        {
            get { return m_ReadTime; }
            set { m_ReadTime = value; }
        }

        public double StartingPPM
        {
            get { return m_StartingPPM; }
            set { m_StartingPPM = value; }
        }

        /// <summary>The column order of CSV_Data, as CalibrationPrecisionMeasurement writes its own.</summary>
        public static string CSV_Label
        {
            get
            {
                return string.Format("MONITORING TYPE,{0},{1},{2},TARGET PPM,STARTING PPM,RESPONSE TIME SECONDS,{3},{4}",
                    CalibrationPrecisionMeasurement.LBL_CAL_GAS_SERIAL_NUM, CalibrationPrecisionMeasurement.LBL_CAL_GAS_TYPE,
                    CalibrationPrecisionMeasurement.LBL_CAL_GAS_PPM, CalibrationPrecisionMeasurement.LBL_READ_TIME,
                    CalibrationPrecisionMeasurement.LBL_FID_ID);
            }
        }

        public string CSV_Data(string CalGasSerialNumber, string CalGasType, double CalGasPPM, double TargetPPM)
        {
            // The PPM values use one decimal in the current culture, e.g. 2.55 becomes "2.6". The
            // read time uses a 24-hour clock. The last column takes the sensor address from the
            // user settings when the row is written, not when the reading was made.
            return string.Format("RESPONSE TIME MEASUREMENT,{0},{1},{2},{3},{4},{5},{6},{7}",
                CalGasSerialNumber,
                CalGasType,
                CalGasPPM.ToString("#0.0"),
                TargetPPM.ToString("#0.0"),
                m_StartingPPM.ToString("#0.0"),
                m_ActualTime,
                m_ReadTime.ToString("yyyy-MM-dd HH:mm:ss"),
                UserSettingsService.Settings.SensorBTAddress);
        }
    }
}
