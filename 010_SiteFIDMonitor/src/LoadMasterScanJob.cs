/*
 * Workflow step that prepares the master scan for a site event and publishes it through
 * ScanMaster, using SiteEventHeader, which must be set beforehand. It reuses the in-memory scan if
 * that scan is the initial master. Otherwise it releases that scan and loads the initial master
 * file from the master directory, or starts an empty scan. The header's Event then decides the
 * path: "init" adopts the master and warns if one already existed, "pc" clears it for a follow-up,
 * and any other event needs an existing master and, when present, a follow-up master file. Finally
 * the master file name is recorded in FIDService.InMemoryLoadedJob.
 */
using System;
using System.IO;

using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;

namespace SiteFID_Monitor
{
    public class LoadMasterScanJob : HeadlessJob
    {
        private SiteEventHeader m_siteEventHeader;
        public SiteEventHeader SiteEventHeader
        {
            get { return m_siteEventHeader; }
            set { m_siteEventHeader = value; }
        }

        private IntegratedScan m_scanMaster;
        public IntegratedScan ScanMaster
        {
            get { return m_scanMaster; }
            set { m_scanMaster = value; }
        }
    
        public override void Start()
        {
            /*
             * 1) INITIAL EVENT 
             *      - a master file with the same name should not exist yet, otherwise a warning is raised
             * 2) FOLLOW UP EVENT 
             *      - There must be a master file with the same name that exists and the 
             *      - that master file must be linked to the current scan
             */
             
            this.ScanMaster = null;

            // ScanMaster was reset to null just above, so the error path leaves it null rather
            // than holding a previous run's result.
            IntegratedScan oldMaster = null;
            bool masterExists = false;
            String tempMasterFilePath;
            IntegratedScan followUpMaster;
            ExternalFileReference masterReference;

            // The initial master file is named after MasterInitialFileName with the ".exml"
            // extension.
            tempMasterFilePath = IntegratedScan.MasterFileDirectory.ToString() + Path.DirectorySeparatorChar +
                this.SiteEventHeader.MasterInitialFileName + @".exml";

            // the initial master is already loaded in memory: it stands for its file below
            if (FIDService.InMemoryLoadedJob.LoadedReferenceFile.FileName.Equals(this.SiteEventHeader.MasterInitialFileName + @".exml") &&
                FIDService.CurrentScan != null &&
                FIDService.CurrentScan.SiteEventHeader.MasterFileName.Equals(this.SiteEventHeader.MasterInitialFileName, StringComparison.CurrentCultureIgnoreCase))
            {
                // The loaded file name is compared case-sensitively, while the current scan's
                // master name is compared ignoring case.
                oldMaster = FIDService.CurrentScan;
            }
            // release the scan currently held in memory
            else if (FIDService.CurrentScan != null)
            {
                // The old header is cleared and the scan dropped before collecting, so its memory
                // can be reclaimed before another master is read from XML.
                FIDService.CurrentScan.SiteEventHeader.ClearForMemRelease();
                FIDService.CurrentScan = null;
                GC.Collect();
            }

            // The file is read only when the in-memory scan was not reused.
            if (oldMaster == null && File.Exists(tempMasterFilePath))
            {
                LoggingService.Log('I', "Loading master data file:" + tempMasterFilePath);
                oldMaster = IntegratedScan.FromXML(tempMasterFilePath);
                LoggingService.Log('I', "Completed loading master data file");
            }

            if (oldMaster == null)
            {
                oldMaster = new IntegratedScan();
                masterExists = false;
                // A fresh scan has no file on disk, so its external reference files are set up
                // here.
                this.SiteEventHeader.SetupExternalReferenceFiles();
            }
            else masterExists = true;

            // Event names are lowered before comparison, so "INIT" and "Init" take this path too.
            if (this.SiteEventHeader.Event.ToLower() == "init")
            {
                // The header first takes the scan information from the loaded master and then
                // replaces the master's header, so the master carries this event's header.
                this.SiteEventHeader.CopyScanRelatedInformation(oldMaster.SiteEventHeader);
                oldMaster.SiteEventHeader = this.SiteEventHeader;
                this.ScanMaster = oldMaster;

                // A warning state, not an error; ScanMaster is already set either way.
                if (masterExists) SetState("WARN_Init_MasterExists");
                else SetState("Done");
            }
            else if (this.SiteEventHeader.Event.ToLower() == "pc")
            {
                this.SiteEventHeader.CopyScanRelatedInformation(oldMaster.SiteEventHeader);
                // Both the scan and the job's header are cleared for a follow-up, whether the
                // master came from disk or was created fresh above.
                oldMaster.ClearForFollowUp();
                this.SiteEventHeader.ClearForFollowUp();
                this.SiteEventHeader.SetupExternalReferenceFiles();
                oldMaster.SiteEventHeader = this.SiteEventHeader;
                this.ScanMaster = oldMaster;
                SetState("Done");
            }
            else if (masterExists)
            {
                followUpMaster = null;
                // The follow-up master is looked up under MasterFileName, while the initial master
                // uses MasterInitialFileName.
                tempMasterFilePath = IntegratedScan.MasterFileDirectory.ToString() + Path.DirectorySeparatorChar +
                    this.SiteEventHeader.MasterFileName + @".exml";
                if (File.Exists(tempMasterFilePath))
                {
                    followUpMaster = IntegratedScan.FromXML(tempMasterFilePath);
                }

                // Without a follow-up file, the initial master itself is cleared and reused.
                if (followUpMaster == null)
                {
                    this.SiteEventHeader.CopyScanRelatedInformation(oldMaster.SiteEventHeader);
                    followUpMaster = oldMaster;
                    this.SiteEventHeader.ClearForFollowUp();
                    followUpMaster.ClearForFollowUp();
                }
                else
                {
                    // With a follow-up file, scan information comes from it, but exceedance points
                    // and initial integrated PPM values are taken from the initial master.
                    this.SiteEventHeader.CopyScanRelatedInformation(followUpMaster.SiteEventHeader);
                    this.SiteEventHeader.ExceedancePoints.Clear();
                    foreach (ExceedancePoint point in oldMaster.SiteEventHeader.ExceedancePoints)
                    {
                        this.SiteEventHeader.ExceedancePoints.Add(point);
                    }
                    this.SiteEventHeader.CopyInitialIntegratedPPMValues(oldMaster.SiteEventHeader);
                }

                followUpMaster.SiteEventHeader = this.SiteEventHeader;
                this.ScanMaster = followUpMaster;
                SetState("Done");
            }
            else
            {
                SetState("ERROR_FollowUp_NoMaster");
            }

            // remember which master file is now loaded
            if (oldMaster.SiteEventHeader != null)
            {
                // Records the master under MasterFileName with the file type MASTER.
                masterReference = new ExternalFileReference();
                masterReference.FileName = this.SiteEventHeader.MasterFileName + @".exml";
                masterReference.FileType = "MASTER";
                FIDService.InMemoryLoadedJob.SetJob(masterReference);
            }
        }
    }
}
