/*
 * Finds the calibration export CSV for the configured sensor, reads its date from the
 * "VERIFICATION SUMMARY" row, and records the file name in the SiteEventHeader. It then sets a
 * workflow state from the result. An exception is captured in LastException and checked before the
 * missing-file case, so "Fail" takes precedence over "NoFile". Otherwise the file's age, compared
 * with the configured warning hours, chooses "OutOfDate" or "Done". SiteEventHeader has to be set
 * before Start whenever a summary row can be found, because the file name is written into it.
 */
using System;
using System.IO;
using System.Linq;
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class LoadCalibrationDataJob : HeadlessJob
    {
        private Exception m_lastException = null;
        private SiteEventHeader m_siteEventHeader;
        private DateTime m_calibrationFileDate;

        public Exception LastException
        {
            get { return m_lastException; }
        }
        public SiteEventHeader SiteEventHeader
        {
            set { m_siteEventHeader = value; }
            get { return m_siteEventHeader; }
        }
        public DateTime CalibrationFileDate
        {
            set { m_calibrationFileDate = value; }
            get { return m_calibrationFileDate; }
        }

        public override void Start()
        {
            m_lastException = null;
            // Reset on every run so a date from an earlier run can't carry over. If no summary row
            // is found, the date stays at MinValue, so the age is huge and the result is
            // "OutOfDate".
            m_calibrationFileDate = DateTime.MinValue;
            Boolean noFileFound = false;
            string calibrationFolder;

            try
            {
                calibrationFolder = CalibrationSummary.ExportFileDirectory;

                if (!Directory.Exists(calibrationFolder))
                {
                    noFileFound = true;
                }
                if (!noFileFound)
                {
                    string[] calibrationFiles;
                    string targetReadFilePathFilter;
                    targetReadFilePathFilter = CalibrationSummary.ExportFilePrefix(UserSettingsService.Settings.SensorBTAddress);
                    // Matches files that start with the prefix built from the sensor's Bluetooth
                    // address and end in ".csv".
                    calibrationFiles = Directory.GetFiles(calibrationFolder, targetReadFilePathFilter + "*.csv");
                    if (calibrationFiles.Count() == 0)
                    {
                        noFileFound = true;
                    }
                    else
                    {
                        if (calibrationFiles.Count() > 1)
                        {
                            // The file that sorts last by name is the one read. With a single file
                            // no sort is needed.
                            Array.Sort(calibrationFiles);
                        }
                        String filePath = calibrationFiles[calibrationFiles.Count() - 1];
                        using (StreamReader fileReader = new StreamReader(filePath))
                        {
                            string sLine = "";
                            while (sLine != null)
                            {
                                sLine = fileReader.ReadLine();
                                if (sLine != null)
                                {
                                    if (sLine.Contains(","))
                                    {
                                        string[] header = sLine.Split(',');
                                        // Only the first row whose first field is "VERIFICATION
                                        // SUMMARY" (case-insensitive) is used, and its fourth
                                        // field is parsed as a date in the current culture. A row
                                        // with fewer than four fields throws, and the exception
                                        // leads to "Fail".
                                        if (!string.IsNullOrEmpty(header[0]) && header[0].Equals("VERIFICATION SUMMARY", StringComparison.CurrentCultureIgnoreCase))
                                        {
                                            m_calibrationFileDate = Convert.ToDateTime(header[3]);
                                            m_siteEventHeader.CalibrationFileName = Path.GetFileName(filePath);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_lastException = ex;
            }

            if (m_lastException != null)
            {
                SetState("Fail");
                return;
            }
            if (noFileFound)
            {
                SetState("NoFile");
                return;
            }
            TimeSpan calibrationFileAge;
            calibrationFileAge = DateTime.Now.Subtract(m_calibrationFileDate);
            // The threshold is inclusive. With a limit of 24 hours, a file dated 30 hours ago
            // gives an age of 30, and 30 >= 24 gives "OutOfDate".
            if (calibrationFileAge.TotalHours >= UserSettingsService.Settings.CalibrationFileOutOfDateHours_Warn)
            {
                SetState("OutOfDate");
                return;
            }

            SetState("Done");
        }
    }
}
