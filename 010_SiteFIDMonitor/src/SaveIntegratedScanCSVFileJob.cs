using System;
using Norlanor.Workflow.Jobs;
using System.IO;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Writes the current scan to CSV and XML and, for follow-ups, copies results into the master
    /// scan, ending in Done or Fail.
    /// </summary>
    public class SaveIntegratedScanCSVFileJob:HeadlessJob
    {
        private bool m_includeLabels;
        private Exception m_lastException = null;
        public bool IncludeLabels
        {
            get{ return m_includeLabels; }
            set{ m_includeLabels=value; }
        }
        public Exception LastException 
        { 
            get{ return m_lastException;} 
        }
        public override void Start()
        {
            // Cleared each run so a previous failure does not force Fail.
            m_lastException = null;
 
            // this is to prevent assertion in release build of ProSEM
            // if SaveScanJob.Start() is rapidly called by clicking 'Save' multiple times
            // the Export to CSV would get called before the Export to whatever ends of causing an assert
            // before the data is sent to ProST and saved in ProST
            // Need to disable any more position breadcrumbs as soon as we can
            // if this assert occurs it also steals the next measurement and ProST save gets the wrong data

            try
            {
                if (FIDService.CurrentScan == null)
                {
                    throw new Exception("Save Failed. No Current Monitoring Data.");
                }

                // presently the enable/disable breadcrumbs is only available in Norlanor.Core
                FIDService fidService = null;
                // A plug-in that is missing or of another type makes these lines throw, and the
                // job ends in Fail.
                fidService = (FIDService)Norlanor.NorlanorCore.Instance.GetPlugIn("FIDService"); 
                fidService.TrackPositionBreadcrumbs = false;

                
                // Order matters: if the CSV export throws, neither the XML nor the master is
                // written.
                FIDService.CurrentScan.ExportToCSV(m_includeLabels);
                FIDService.CurrentScan.ToXML();
                if (FIDService.CurrentScan.SiteEventHeader.IsFollowUp)
                {
                    // The master path is directory + separator + name + ".exml", e.g. \Masters and
                    // A1 give \Masters\A1.exml.
                    IntegratedScan scanMaster=null;
                    // Need to update the master here
                    string mFileName = IntegratedScan.MasterFileDirectory.ToString() +
                        Path.DirectorySeparatorChar + FIDService.CurrentScan.SiteEventHeader.MasterInitialFileName + ".exml";
                    // A missing master file, or FromXML returning null, is skipped and the job
                    // still ends in Done.
                    if (File.Exists(mFileName))
                    {
                        scanMaster = IntegratedScan.FromXML(mFileName);
                        if (scanMaster != null)
                        {
                            ExceedancePoint exc = null;
                            // Get the exceedance points and copy to the master
                            scanMaster.SiteEventHeader.ExceedancePoints.Clear();
                            // The master's list is replaced, not merged, so it ends with exactly
                            // the follow-up's points.
                            foreach (ExceedancePoint m in FIDService.CurrentScan.SiteEventHeader.ExceedancePoints)
                            {
                                exc = m;
                                scanMaster.SiteEventHeader.ExceedancePoints.Add(exc);
                            }

                            // Update the master's integrated PPM
                            switch (FIDService.CurrentScan.SiteEventHeader.Event.ToLower())
                            {
                                // init, pc and unrecognised events leave the master's PPM values
                                // unchanged.
                                case "init":
                                    break;
                                case "pc":
                                    break;
                                case "1-10d":
                                    scanMaster.SiteEventHeader.TenDay1_initialIntegratedPPM = FIDService.CurrentScan.IntegratedPPM;
                                    break;
                                case "2-10d":
                                    scanMaster.SiteEventHeader.TenDay2_initialIntegratedPPM = FIDService.CurrentScan.IntegratedPPM;
                                    break;
                                case "month":
                                    scanMaster.SiteEventHeader.ThirtyDay_initialIntegratedPPM = FIDService.CurrentScan.IntegratedPPM;
                                    break;
                                case "month10d":
                                    scanMaster.SiteEventHeader.Month10_initialIntegratedPPM = FIDService.CurrentScan.IntegratedPPM;
                                    break;
                            }

                            scanMaster.ToXML();
                        }
                    }
                }


            }
            catch (Exception exSave)
            {
                // Kept for callers through LastException; an exception anywhere above leads to
                // Fail.
                m_lastException = exSave;
            }

            if (m_lastException == null)
                SetState("Done");
            else
                SetState("Fail");
        }
    }
}
