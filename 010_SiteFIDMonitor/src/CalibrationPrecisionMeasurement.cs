/*
 * Holds one calibration precision check. It compares a target gas concentration with what the
 * detector reported, derives the difference, the percentage and a threshold test, and builds a CSV
 * header and row for export. CalibrationPrecisionMeasurement works only from stored values, and
 * its row lines up column for column with CSV_Label. TempCalibrationPrecisionMeasurement fetches
 * the live detector value from the FIDService plug-in on every ActualPPM access, so its difference
 * and threshold test follow the sensor. Both classes compare the absolute fractional difference
 * with CalibrationPrecision_Threshold_Pct from the user settings.
 */
using System;
using Norlanor;

namespace SiteFID_Monitor
{
    public class CalibrationPrecisionMeasurement
    {
        /// <summary>
        /// These are the CSV header texts. CSV_Label uses them in the same order in which CSV_Data
        /// writes its values, so adding a column means changing both.
        /// </summary>
        public const string LBL_CAL_GAS_SERIAL_NUM = "CAL GAS SERIAL NUMBER";
        public const string LBL_CAL_GAS_PPM = "CAL GAS CONCENTRATION (ppmv)";
        public const string LBL_CAL_GAS_TYPE = "CAL GAS TYPE";
        public const string LBL_PRECISION_PPM =  "DETECTOR CONCENTRATION (ppmv)";
        public const string LBL_PRECISION_DIFF = "DIFFERENCE (ppmv)";
        public const string LBL_PRECISION_DIFF_PCT = "DIFFERENCE (%)";
        public const string LBL_ZERO_AIR_PPM = "ZERO AIR PPM";
        public const string LBL_READ_TIME = "TIMESTAMP";
        public const string LBL_FID_ID = "INSTRUMENT ID";

        private double m_targetPPM;
        private double m_zeroAirPPM;
        private double m_actualPPM;
        private DateTime m_ReadTime;
        private bool m_isComplete;

        public CalibrationPrecisionMeasurement()
        {
            m_isComplete = false;
        }

        public bool IsComplete
        {
            get
            {
                return m_isComplete;
            }
            set
            {
                m_isComplete = value;
            }
        }

        public double TargetPPM
        {
            get
            {
                return m_targetPPM;
            } 
            set
            {
                m_targetPPM = value;
            }
        }

        public double ActualPPM
        {
            get
            {
                return m_actualPPM;
            } 
            set
            {
                m_actualPPM = value;
            }
        }

        public double ZeroAirPPM
        {
            get
            {
                return m_zeroAirPPM;
            }
            set
            {
                m_zeroAirPPM = value;
            }
        }
        public double Difference
        {
            get
            {
                // The result is signed and is positive when the detector reads above target. A
                // target of 100 and an actual of 103 give 3.
                return ActualPPM - m_targetPPM;
            }
        }

        public Double DifferencePct
        {
            get
            {
                // This is a fraction, not a percent: 3 / 100 gives 0.03. A zero TargetPPM gives
                // infinity, or NaN when Difference is also zero.
                return Difference / m_targetPPM;
            }
        }

        public bool IsAboveThreshold
        {
            get
            {
                // The absolute value counts low readings the same as high ones, so 94 against 100
                // gives 0.06. The setting is compared with the fraction, not with the ×100 figure
                // that CSV_Data writes, and a NaN fraction never passes.
                return Math.Abs(DifferencePct) >= UserSettingsService.Settings.CalibrationPrecision_Threshold_Pct;
            }
        }

        public DateTime ReadTime
        {
            get
            {
                return m_ReadTime;
            }
            set
            {
                m_ReadTime = value;
            }
        }


        public static string CSV_Label
        {
            get
            {
                // The first header column, MONITORING TYPE, is filled in each row by the fixed
                // text that CSV_Data puts first.
                return string.Format("MONITORING TYPE,{0},{1},{2},{3},{4},{5},{6},{7}, {8}",
                    LBL_CAL_GAS_SERIAL_NUM , LBL_CAL_GAS_TYPE, LBL_CAL_GAS_PPM, LBL_PRECISION_PPM, LBL_PRECISION_DIFF, LBL_PRECISION_DIFF_PCT, LBL_ZERO_AIR_PPM, LBL_READ_TIME, LBL_FID_ID);
            }
        }

        internal string CSV_Data(string CalGasSerialNumber, string CalGasType)
        {
            // Numbers are printed with one decimal, and the fraction is scaled by 100, so 0.03
            // prints as 3.0. The last column is SensorBTAddress from the user settings.
            return string.Format("PRECISION MEASUREMENT,{0},{1},{2},{3},{4},{5},{6},{7},{8}",
                                CalGasSerialNumber,
                                CalGasType,
                                m_targetPPM.ToString("#0.0"),
                                ActualPPM.ToString("#0.0"),
                                Difference.ToString("#0.0"),
                                (DifferencePct * 100.0).ToString("#0.0"),
                                ZeroAirPPM.ToString("#0.0"),
                                ReadTime.ToString("yyyy-MM-dd HH:mm:ss"),
                                UserSettingsService.Settings.SensorBTAddress);
        }
    }

    public class TempCalibrationPrecisionMeasurement
    {
        private double m_targetPPM;
        private double m_actualPPM;

        public TempCalibrationPrecisionMeasurement()
        {
        }

        public double TargetPPM
        {
            get
            {
                return m_targetPPM;
            }
            set
            {
                m_targetPPM = value;
            }
        }

        public double ActualPPM
        {
            get
            {
                //bind the local actual PPM to the sensor reading
                FIDService fc = null;
                // The plug-in is looked up by key on every read, so each access gives the sensor's
                // latest PPM and overwrites the value LockedActualPPM returns.
                fc = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
                m_actualPPM = fc.CurrentReading.PPM;
                return m_actualPPM;
            }
        }

        public double LockedActualPPM
        {
            get
            {
                // Returns the value kept by the last read of ActualPPM, or 0 before any read,
                // without asking the sensor.
                return m_actualPPM;
            }
        }

        public double Difference
        {
            get
            {
                // This reads ActualPPM, so every use of Difference, DifferencePct or
                // IsAboveThreshold takes a fresh sensor reading and also updates LockedActualPPM.
                return ActualPPM - m_targetPPM;
            }
        }

        public Double DifferencePct
        {
            get
            {
                return Difference / m_targetPPM;
            }
        }

        public bool IsAboveThreshold
        {
            get
            {
                return Math.Abs(DifferencePct) >= UserSettingsService.Settings.CalibrationPrecision_Threshold_Pct;
            }
        }

    }
}
