using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Norlanor.Forms;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using System.Security.Cryptography;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The screen reports its outcome by passing "Done", "Fail" or "Cancel" to SetState. If
    /// SiteEventHeader is null when InitializeData runs, no defaults are chosen and OutputFileName
    /// stays empty.
    /// </summary>
    public class ExportView : NorlanorScreen
    {
        /// <summary>
        /// Shared selection state: the source label, the export format code, the site and the
        /// period. Both click handlers and the export read it, and LoadSiteEventMasterScanFromFile
        /// copies its Site onto each scan it loads.
        /// </summary>
        public SiteEventHeader SiteEventHeader { get; set; }

        /// <summary>
        /// Holds a bare file name without a directory; the export puts
        /// IntegratedScan.ExportFileDirectory in front of it. It is empty until InitializeData or a
        /// format click derives it, and ReadyToExport requires it to be non-empty.
        /// </summary>
        string m_OutputFileName = "";
        string m_resultString = "Export complete";

        /// <summary>
        /// ExportMasterDataFilesToSingleExportFile maps the format code as follows: "KML" gives
        /// KML, "XML" gives XML_SPREADSHEET, and anything else gives CSV. UNKNOWN is never chosen
        /// there.
        /// </summary>
        public enum ExportType
        {
            KML,
            CSV,
            XML_SPREADSHEET,
            UNKNOWN
        }

        public string OutputFileName { get { return m_OutputFileName; } set { m_OutputFileName = value; } }


        public string ResultString { get { return m_resultString; } set { m_resultString = value; } }
        

        /// <summary>
        /// Builds the animation timer through the m_AnimationTimer property, so its Tick handler is
        /// attached at once; the timer stays disabled until OnActivated. Any exception here is
        /// swallowed, which would leave m_AnimationTimer null.
        /// </summary>
        public ExportView(string blueprintPath)
            : base(blueprintPath)
        {
            try
            {
                m_AnimationTimer = new System.Windows.Forms.Timer();
                // With 200 ms between ticks, each frame of a three-frame signal band shows for
                // about 0.2 s, and a band cycles in about 0.6 s.
                m_AnimationTimer.Interval = 200;
                // Same value as the field initializer. It is exposed through AnimationLength, but
                // the tick logic uses its own fixed bands of three frames.
                m_animationLength = 3;


            }
            catch (Exception)
            {
            }
        }

        #region IDisposable Members
        /// <summary>
        /// Performs tasks associated with freeing, releasing, or resetting resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Runs only on explicit disposal and removes the two FieldClicked handlers that
            // InitializeData attached, so the panels no longer hold delegates pointing at this
            // screen. Removal works with a freshly built delegate because delegates with the same
            // method and target compare equal.
            if (disposing)
            {
                if (m_actionBar != null)
                {
                    m_actionBar.FieldClicked -= new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);
                }
                if (m_body != null)
                {
                    m_body.FieldClicked -= new UIPanel.FieldClickedEventHandler(m_body_FieldClicked);
                }
            }

            base.Dispose(disposing);
        }
        #endregion

        /// <summary>
        /// Gate for the export button: true only when OutputFileName and the header's selected
        /// source label are both non-empty. The format is not checked, because an empty or unknown
        /// format code falls back to CSV in the export. SiteEventHeader must be set when this is
        /// read.
        /// </summary>
        public bool ReadyToExport
        {
            get
            {
                bool outputfileOK = !string.IsNullOrEmpty(this.OutputFileName);
                if (string.IsNullOrEmpty(this.SiteEventHeader.SelectedMasterDataFileToExport))
                {
                    return false;
                }
                return outputfileOK;
            }
        }               
        #region Methods

        /// <summary>
        /// Looks up the body, action and header panels by extended attribute name and wires the two
        /// click handlers. After that it fills defaults on SiteEventHeader: the source label, then
        /// the format, and finally the output name that depends on both.
        /// </summary>
        protected override void InitializeData()
        {
            base.InitializeData();
            m_body = (UIPanel)this.GetExtendedAttribute("dp_Body");
            m_actionBar = (UIPanel)this.GetExtendedAttribute("dp_Action");

            m_actionBar.FieldClicked += new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);
            m_body.FieldClicked += new UIPanel.FieldClickedEventHandler(m_body_FieldClicked);
            m_gps_Header = (UIPanel)this.GetExtendedAttribute("dp_Header");
            // Defaults the source to the whole-site label only when a site is set, no source is
            // selected yet and the header names a master file. A site "North Field" with long
            // period text "Q1" gives "North Field (Q1)", the exact text the export compares
            // against to choose its whole-site path.
            if (this.SiteEventHeader != null && this.SiteEventHeader.Site != null && string.IsNullOrEmpty(this.SiteEventHeader.SelectedMasterDataFileToExport) && !string.IsNullOrEmpty(this.SiteEventHeader.MasterFileName))
            {
                string masterFileDefault = this.SiteEventHeader.Site.Name + " (" + this.SiteEventHeader.PeriodObject.PeriodDisplayStringLongValue + ")";
                this.SiteEventHeader.SelectedMasterDataFileToExport = masterFileDefault;
            }
            // When no format is chosen, takes the ShortRK of the first ExportFileFormatTypes
            // entry; that code is later compared with "KML" and "XML". If the lookup throws or
            // returns nothing, the format stays empty and the output name below ends in a bare
            // dot.
            if (this.SiteEventHeader != null && string.IsNullOrEmpty(this.SiteEventHeader.SelectedMasterDataFileExportFormat))
            {
                List<ValidValue> Formats = null;
                try
                {
                    Formats = ValidValueManager.GetValidValues("ExportFileFormatTypes");
                    if (Formats.Count > 0)
                    {
                        this.SiteEventHeader.SelectedMasterDataFileExportFormat = Formats[0].ShortRK;
                    }
                }
                catch (Exception)
                {
                }
            }                        
            // Drops any ".exml" from the source label and appends the format code. For example,
            // "MASTER_A_PC.exml" with "CSV" gives "MASTER_A_PC.CSV", and "North Field (Q1)" with
            // "KML" gives "North Field (Q1).KML". The label must be non-null at this point.
            if (this.SiteEventHeader != null)
            {
                this.OutputFileName = this.SiteEventHeader.SelectedMasterDataFileToExport.Replace(".exml","") + '.' + this.SiteEventHeader.SelectedMasterDataFileExportFormat;
            }

        }

        /// <summary>
        /// Field names are lower-cased before matching, so "Btn_Export" and "btn_export" are the
        /// same button. Pressing export while ReadyToExport is false does nothing and leaves the
        /// screen state unchanged.
        /// </summary>
        void m_actionBar_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            switch (e.Field.Name.ToLower())
            {
                case "btn_cancel":
                    this.OnCancel();
                    break;

                case "btn_export":
                    if (this.ReadyToExport)
                    {
                        this.OnExport();
                    }
                    break;
            }
        }

        
        /// <summary>
        /// Runs the export on the calling thread and turns its boolean result into a screen state.
        /// It sets "Done" on success, and "Fail" on failure or when no source label is selected;
        /// the export shows its own message boxes for some failures.
        /// </summary>
        private void OnExport()
        {
            //Get the files linked to the chosen master file and export them in a single event
            if (this.SiteEventHeader.SelectedMasterDataFileToExport != null && this.SiteEventHeader.SelectedMasterDataFileToExport.Length > 0)
            {
                if (ExportMasterDataFilesToSingleExportFile(this.SiteEventHeader.SelectedMasterDataFileToExport))
                {
                    this.SetState("Done");
                }
                else
                {
                    this.SetState("Fail");
                }
            }
            else
            {
                this.SetState("Fail");                
            }
        }
        
        /// <summary>
        /// Cancel only changes the screen state; it does not touch SiteEventHeader or any file.
        /// </summary>
        private void OnCancel()
        {
            this.SetState("Cancel");
        }

        /// <summary>
        /// When the format field is clicked, recomputes OutputFileName with the same rule as
        /// InitializeData, using the format SiteEventHeader holds when the event is raised. If no
        /// format is set, the previous name is kept.
        /// </summary>
        void m_body_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            switch (e.Field.Name.ToLower())
            {
                case "dat_fileformat":
                    if (this.SiteEventHeader != null && !string.IsNullOrEmpty(this.SiteEventHeader.SelectedMasterDataFileExportFormat))
                    {
                        //Update export name
                        this.OutputFileName = this.SiteEventHeader.SelectedMasterDataFileToExport.Replace(".exml", "") + '.' + this.SiteEventHeader.SelectedMasterDataFileExportFormat;
                    }
                    break;
            }
        }

        /// <summary>
        /// Loads a master scan file, makes it FIDService.CurrentScan and returns it, or returns
        /// null. A scan already current for the same file is reused without reading disk. Otherwise
        /// the current scan is released first, so CurrentScan is null after any failed load. The
        /// loaded scan gets this screen's Site, and its BACKGROUND and VERIFICATION references fill
        /// the background and calibration names that ExtractAndWriteExportData later reads.
        /// </summary>
        public IntegratedScan LoadSiteEventMasterScanFromFile(string targetFile)
        {
            IntegratedScan loadedScan = null;
            LoggingService.Log('I', "Loading Master Scan File");
            //check if we already have this file loaded            
            string masterScanFileName = Path.GetFileName(targetFile);
            // The reuse test has two parts. The in-memory job's reference name must equal the bare
            // file name exactly (case-sensitive), and the current scan's master name must equal
            // that name without ".exml", ignoring case. For example, "MASTER_A.exml" matches a
            // current scan whose MasterFileName is "master_a".
            if (FIDService.InMemoryLoadedJob.LoadedReferenceFile.FileName.Equals(masterScanFileName) && FIDService.CurrentScan != null
                && FIDService.CurrentScan.SiteEventHeader.MasterFileName.Equals(masterScanFileName.Replace(".exml", ""), StringComparison.CurrentCultureIgnoreCase))
            {
                loadedScan = FIDService.CurrentScan;
                LoggingService.Log('I', "Loading Master Scan File Complete - File already loaded");
                return loadedScan;
            }
            // Releases the previous scan and forces a collection before reading the new one. This
            // happens even when the target file turns out to be missing or unreadable.
            if (FIDService.CurrentScan != null)
            {
                FIDService.CurrentScan.SiteEventHeader.ClearForMemRelease();
                FIDService.CurrentScan = null;
                System.GC.Collect();
            }
            ExternalFileReference lsRef;

            // A missing file skips loading and falls through to the null check below.
            if (System.IO.File.Exists(targetFile))
            {                
                loadedScan = IntegratedScan.FromXML(targetFile);
                if (loadedScan == null)
                {
                    LoggingService.Log('I', "Loading Master Scan File Complete - Failed to load from XML");
                    return null;
                }
                //Add assumption in here of the external file reference that updates the header to the file that comes from the selected filename
                lsRef = new ExternalFileReference();
                // The job reference is rebuilt from the master name stored inside the file, not
                // from targetFile. That inner name plus ".exml" is what the reuse test compares on
                // the next call.
                lsRef.FileName = loadedScan.SiteEventHeader.MasterFileName + ".exml";
                lsRef.FileType = "MASTER";
                FIDService.InMemoryLoadedJob.SetJob(lsRef);
            }
            // Reached with null only when the file did not exist, because a file that parsed to
            // null already returned above.
            if(loadedScan == null)
            {
                LoggingService.Log('I', "Loading Master Scan File Complete - Failed to load from XML");
                return null;
            }

            //Just in case the inner file has a different reference in the file name!
            SiteGrid existingGrid = loadedScan.SiteEventHeader.SiteGrid;
            
            // The grid is read before Site is replaced and written back afterwards, so the scan
            // keeps the grid from the file while taking this screen's Site. this.SiteEventHeader
            // must be set for this line.
            loadedScan.SiteEventHeader.Site = this.SiteEventHeader.Site;
            loadedScan.SiteEventHeader.SiteGrid = existingGrid;

            //assume inner date file referencss are correct
            bool setVerify = false;
            bool setBackground = false;
            // Copies file references into the header until both a BACKGROUND and a VERIFICATION
            // entry have been seen; until then, a later entry of the same kind overwrites an
            // earlier one. For example, BACKGROUND a, BACKGROUND b, VERIFICATION c, BACKGROUND d
            // gives background b and calibration c, and d is never read. FileType matching is
            // case-sensitive.
            foreach (ExternalFileReference edf in loadedScan.SiteEventHeader.ExternalFileReferences)
            {
                if (edf.FileType.Equals("BACKGROUND"))
                {
                    loadedScan.SiteEventHeader.BackgroundFileName = edf.FileName;
                    setBackground = true;
                    if (setVerify)
                    {
                        break;
                    }
                }

                if (edf.FileType.Equals("VERIFICATION"))
                {
                    loadedScan.SiteEventHeader.CalibrationFileName = edf.FileName;
                    setVerify = true;
                    if (setBackground)
                    {
                        break;
                    }
                }

            }
            // Only a successful load from disk reaches here.
            FIDService.CurrentScan = loadedScan;
            LoggingService.Log('I', "Loading Master Scan File Complete");
            return loadedScan;
        }
        /// <summary>
        /// Produces one file named OutputFileName in IntegratedScan.ExportFileDirectory and returns
        /// whether it finished. If masterFileName equals the whole-site label, it feeds every
        /// matching master file, across grids and event types, into one shared output. Otherwise it
        /// exports the single named file from IntegratedScan.MasterFileDirectory. A wait cursor is
        /// shown and disposed before each return.
        /// </summary>
        public bool ExportMasterDataFilesToSingleExportFile(string masterFileName)
        {
            // If the cursor cannot be created, the error is only logged and the export goes on
            // without it; that is why each exit checks cur for null.
            AnimatedWaitCursor cur = null;
            try
            {
                cur = new AnimatedWaitCursor();
            }
            catch (Exception e)
            {
                LoggingService.Log('E', "Error starting animated cursor:" + e.Message);
            }
            // Pauses the calling thread for 300 ms before any export work.
            Thread.Sleep(300);
            ExportType fileFormat = ExportType.KML;
                        
            // Matches the code case-insensitively: "kml" gives KML and "Xml" gives
            // XML_SPREADSHEET. "CSV", any other code, an empty code or a null header all give CSV.
            if (this.SiteEventHeader != null && !string.IsNullOrEmpty(this.SiteEventHeader.SelectedMasterDataFileExportFormat) && this.SiteEventHeader.SelectedMasterDataFileExportFormat.Equals("KML",StringComparison.CurrentCultureIgnoreCase))
            {
                fileFormat = ExportType.KML;
            }
            else if(this.SiteEventHeader != null && !string.IsNullOrEmpty(this.SiteEventHeader.SelectedMasterDataFileExportFormat) && this.SiteEventHeader.SelectedMasterDataFileExportFormat.Equals("XML",StringComparison.CurrentCultureIgnoreCase))
            {
                fileFormat = ExportType.XML_SPREADSHEET;
            }
            else //the default selection will be CSV
            {
                fileFormat = ExportType.CSV;
            }
            // Directory prefix used for the KML and spreadsheet outputs; the CSV branches build
            // the same path inline.
            string outputDirPath = IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar;

            ExportDataBase exportData = null;
            // An empty name fails before the header is touched.
            if (string.IsNullOrEmpty(masterFileName))
            {
                if (cur != null)
                {
                    cur.Dispose();
                }                
                return false;
            }
            // Whole-site path. The comparison is exact and case-sensitive against the same "<site>
            // (<period>)" text InitializeData stores, so a real file name such as "MASTER_A.exml"
            // goes to the single-file branch below.
            if (masterFileName.Equals(this.SiteEventHeader.Site.Name + " (" + this.SiteEventHeader.PeriodObject.PeriodDisplayStringLongValue + ")"))
            {
                try
                {
                    // KML and spreadsheet outputs are opened once here for the whole site.
                    // ExtractAndWriteExportData is later called with fullSiteExport true, which
                    // makes it skip its own opening and saving, so rows from every master file go
                    // into these shared streams.
                    if (fileFormat == ExportType.KML)
                    {
                        KML.InitializeKML(outputDirPath + this.OutputFileName);
                    }
                    else if (fileFormat == ExportType.XML_SPREADSHEET)
                    {
                        // The workbook is built as one stream per sheet: Summary, Integrated
                        // Measurements, Instant Measurements, Position breadcrumbs and Background
                        // Measurements. Each sheet is begun, sized and given its header row here
                        // before any data, so later rows from each master file only need
                        // AddRowOnTheFly on the matching stream type.
                        ExcelManager.InitializeWorkbook(outputDirPath + this.OutputFileName, ExcelManager.StreamType.Default, IntegratedScan.ExportTempXMLFileDirectory.ToString(), true);                        
                        // Header cells come from splitting the comma-separated label, so a label
                        // "A,B,C" gives three columns.
                        string[] headerValues = IntegratedScan.CSV_SummarySheet_Header_Label.Split(new char[] { ',' });
                        List<string> lHeaders = new List<string>(headerValues);
                        
                        ExcelManager.BeginWorksheet("Summary", ExcelManager.StreamType.Summary);
                        ExcelManager.SetupColumnsOnTheFly(lHeaders.Count, ExcelManager.StreamType.Summary);
                        ExcelManager.AddHeaderOnTheFly(lHeaders, ExcelManager.StreamType.Summary);

                        ExcelManager.BeginWorksheet("Integrated Measurements", ExcelManager.StreamType.IntegratedScans);
                        headerValues = IntegratedScan.CSV_Header_Label.Split(new char[] { ',' });
                        List<string> lsiteHeaders = new List<string>(headerValues);

                        List<string> measurementHeaders = Measurement.GetGenericMeasurementExportDataHeader();
                        ExcelManager.SetupColumnsOnTheFly(lsiteHeaders.Count + measurementHeaders.Count, ExcelManager.StreamType.IntegratedScans);
                        ExcelManager.AddHeaderOnTheFly(measurementHeaders, ExcelManager.StreamType.IntegratedScans);
                        
                        ExcelManager.BeginWorksheet("Instant Measurements", ExcelManager.StreamType.InstantScans);
                        ExcelManager.SetupColumnsOnTheFly(measurementHeaders.Count, ExcelManager.StreamType.InstantScans);
                        ExcelManager.AddHeaderOnTheFly(measurementHeaders, ExcelManager.StreamType.InstantScans);

                        ExcelManager.BeginWorksheet("Position breadcrumbs", ExcelManager.StreamType.PositionBreadcrumbs);
                        ExcelManager.SetupColumnsOnTheFly(PositionBreadcrumb.GetExportDataHeader().Count, ExcelManager.StreamType.PositionBreadcrumbs);
                        ExcelManager.AddHeaderOnTheFly(PositionBreadcrumb.GetExportDataHeader(), ExcelManager.StreamType.PositionBreadcrumbs);

                        ExcelManager.BeginWorksheet("Background Measurements", ExcelManager.StreamType.Background);
                        headerValues = BackgroundSummary.CSV_Label.Split(new char[] { ',' });
                        List<string> backgroundHeaders = new List<string>(headerValues);
                        ExcelManager.SetupColumnsOnTheFly(backgroundHeaders.Count, ExcelManager.StreamType.Background);
                        ExcelManager.AddHeaderOnTheFly(backgroundHeaders, ExcelManager.StreamType.Background);
                    }

                    // finalHash stays null for KML and spreadsheet, and only the CSV call writes
                    // on the fly, so only CSV output is hashed.
                    HashAlgorithm finalHash = null;
                    List<ValidValue> sEvents = new List<ValidValue>();
                    try
                    {
                        // Event types drive the inner loop. If the lookup throws, the list stays
                        // empty and no master file is looked for. CSV then fails with the
                        // no-valid-files message, while the other formats finish without data
                        // rows.
                        sEvents = ValidValueManager.GetValidValues("EventType");
                    }
                    catch (Exception)
                    {
                        //Unable to get validvalues so we will just default to empty
                    }

                    // Full-site CSV is built by appending. Any older file of the same name is
                    // deleted once here, and each ExtractAndWriteExportData call then opens it in
                    // append mode and feeds the same finalHash, so one digest spans every file's
                    // lines in order.
                    if (fileFormat == ExportType.CSV)
                    {
                        finalHash = MD5.Create();
                        finalHash.Initialize();
                        if (System.IO.File.Exists(IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName))
                        {
                            System.IO.File.Delete(IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName);
                        }                        
                    }
                    // Counts master files found on disk across all grids and events; it only
                    // decides whether the no-valid-files message is shown.
                    int actualGridsWithDate = 0;
                    // A basic site makes one pass with no grid, and an integrated site makes one
                    // pass per SiteGrids entry. For example, 3 grids and 4 event types give up to
                    // 12 candidate master files.
                    int gridCount = 1;
                    if (this.SiteEventHeader.Site.UseIntegrated)
                    {
                        gridCount = this.SiteEventHeader.Site.SiteGrids.Count;
                    }

                    for(int h = 0; h< gridCount;h++)
                    {
                        // Each event type's ValueCode becomes the last part of a master file name.
                        foreach (ValidValue se in sEvents)
                        {
                            // Builds the name from the site name with spaces removed, the grid ID
                            // for integrated sites, the period string and the event code. Site
                            // "North Field", grid 3, period "Q1" and event "PC" give
                            // "MASTER_NorthField_GRID_3_Q1_PC"; without grids the result is
                            // "MASTER_NorthField_Q1_PC".
                            string outputFile = null;
                            if (this.SiteEventHeader.Site != null)
                            {
                                if (this.SiteEventHeader.Site.UseIntegrated)
                                {
                                    if (this.SiteEventHeader.Site.SiteGrids[h] != null)
                                    {
                                        outputFile = "MASTER_" + this.SiteEventHeader.Site.Name.Replace(" ", "") + "_GRID_" + this.SiteEventHeader.Site.SiteGrids[h].ID + '_' + this.SiteEventHeader.PeriodTypePeriodString + '_' + se.ValueCode;
                                    }
                                }
                                else //its a basic (non integrated) site                        
                                {
                                    outputFile = "MASTER_" + this.SiteEventHeader.Site.Name.Replace(" ", "") + '_' + this.SiteEventHeader.PeriodTypePeriodString + '_' + se.ValueCode;
                                }
                            }
                            //find the file
                            string wantedExportFile = IntegratedScan.MasterFileDirectory.ToString() + Path.DirectorySeparatorChar + outputFile + ".exml";
                            // Combinations with no file on disk are skipped silently. If no name
                            // was built, null concatenates as empty, so the path checked is the
                            // directory plus ".exml".
                            if (!string.IsNullOrEmpty(wantedExportFile) && System.IO.File.Exists(wantedExportFile))
                            {
                                //load the file
                                actualGridsWithDate++;
                                // Each load replaces FIDService.CurrentScan, so after the loop the
                                // current scan is the last master file processed. A failed load
                                // aborts the whole export even if earlier files were already
                                // written.
                                IntegratedScan loadedMasterScan = LoadSiteEventMasterScanFromFile(wantedExportFile);

                                if (loadedMasterScan == null)
                                {
                                    if (cur != null)
                                    {
                                        cur.Dispose();
                                    }
                                    LoggingService.Log('E', "Loaded master scan is null and so could not continue with the data export");
                                    return false;
                                }
                                // A scan without a header takes this screen's header in its place,
                                // so the writer still has site and event data.
                                if (loadedMasterScan.SiteEventHeader == null)
                                {
                                    loadedMasterScan.SiteEventHeader = this.SiteEventHeader;
                                }
                                // CSV passes includeHeaderLabel and writeToFileOnTheFly as true,
                                // together with the shared hash. The other formats pass false for
                                // both and rely on the sheet headers set up above. fullSiteExport
                                // is true in both calls, which sends spreadsheet rows to the
                                // per-sheet streams and makes CSV append.
                                if (fileFormat == ExportType.CSV)
                                {                                    
                                    exportData = ExtractAndWriteExportData(loadedMasterScan, true, fileFormat, IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName, true, true, finalHash);
                                }
                                else
                                {
                                    exportData = ExtractAndWriteExportData(loadedMasterScan, false, fileFormat, IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName, true, false, finalHash);
                                }
                                // Only CSV returns a buffer object. For KML and spreadsheet the
                                // result is null even on success, so a null result counts as
                                // failure only for CSV.
                                if (fileFormat != ExportType.XML_SPREADSHEET && fileFormat != ExportType.KML)
                                {
                                    if (exportData == null)
                                    {
                                        if (cur != null)
                                        {
                                            cur.Dispose();
                                        }
                                        LoggingService.Log('E', "Extracted Export data was null so we could not continue with the data export");
                                        return false;
                                    }
                                }//otherwise because the dataExports are also the a filestreams we can ignore the the check
                            }
                        }
                    }
                    // After the loop, a null CSV result can only mean that no master file was
                    // processed, because a null result inside the loop already returned.
                    if (fileFormat != ExportType.XML_SPREADSHEET && fileFormat != ExportType.KML)
                    {
                        if (exportData == null)
                        {                            
                            LoggingService.Log('E', "Could not complete export. Extracted data was not valid.");
                            if (cur != null)
                            {
                                cur.Dispose();
                            }
                            if (actualGridsWithDate == 0)
                            {
                                MessageBox.Show("There are no valid files to export for the period:" + this.SiteEventHeader.PeriodTypePeriodString);
                                LoggingService.Log('E', "Export failed. There are no valid files to export for the period:" + this.SiteEventHeader.PeriodTypePeriodString);
                            }
                            return false;
                        }
                    }

                    // Ends each sheet stream in the order the sheets were begun. The Background
                    // stream is saved before the Default stream is closed, and
                    // ConcatenateAndSaveXMLWorkbook runs last.
                    if (fileFormat == ExportType.XML_SPREADSHEET)
                    {
                        ExcelManager.EndWorksheet("Summary", ExcelManager.StreamType.Summary);
                        ExcelManager.CloseStream(ExcelManager.StreamType.Summary);

                        ExcelManager.EndWorksheet("Integrated Measurements", ExcelManager.StreamType.IntegratedScans);
                        ExcelManager.CloseStream(ExcelManager.StreamType.IntegratedScans);

                        ExcelManager.EndWorksheet("Instant Measurements", ExcelManager.StreamType.InstantScans);
                        ExcelManager.CloseStream(ExcelManager.StreamType.InstantScans);

                        ExcelManager.EndWorksheet("Position breadcrumbs", ExcelManager.StreamType.PositionBreadcrumbs);
                        ExcelManager.CloseStream(ExcelManager.StreamType.PositionBreadcrumbs);
                        
                        ExcelManager.EndWorksheet("Background Measurements", ExcelManager.StreamType.Background);
                        ExcelManager.SaveXMLFileStream(ExcelManager.StreamType.Background);
                        ExcelManager.CloseStream(ExcelManager.StreamType.Default);

                        ExcelManager.ConcatenateAndSaveXMLWorkbook();
                    }
                    else if (fileFormat == ExportType.KML)
                    {
                        // One save for the whole site, after every master file's folders have been
                        // added.
                        KML.SaveKMLFileStream();
                    }
                    else if (fileFormat == ExportType.CSV)
                    {
                        // Appends the checksum after the last file's writer was closed inside
                        // ExtractAndWriteExportData, so this reopens the file in append mode.
                        FinalizeAndAppendCheckSum(finalHash, IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName);
                    }

                    if (cur != null)
                    {
                        cur.Dispose();
                    }
                    return true;
                }
                catch (Exception)
                {
                    // Any exception on the whole-site path, including one from the header setup
                    // calls, ends the export with false.
                    if (cur != null)
                    {
                        cur.Dispose();
                    }
                    return false;
                }
            }
            else
            {
                // Single-file path: masterFileName is a file name inside
                // IntegratedScan.MasterFileDirectory, for example "MASTER_A_PC.exml".
                string wantedExportFile = IntegratedScan.MasterFileDirectory.ToString() + Path.DirectorySeparatorChar + masterFileName;
                if (string.IsNullOrEmpty(wantedExportFile) || !System.IO.File.Exists(wantedExportFile))
                {
                    if (cur != null)
                    {
                        cur.Dispose();
                    }
                    LoggingService.Log('E', "Master data file does not exist or the name is not valid");
                    return false;
                }
                // These collections bracket the load, in addition to the one the loader forces
                // when it releases the previous scan.
                GC.Collect();
                IntegratedScan loadedMasterScan = LoadSiteEventMasterScanFromFile(wantedExportFile);
                GC.Collect();
                if (loadedMasterScan == null)
                {
                    if (cur != null)
                    {
                        cur.Dispose();
                    }
                    return false;
                }
                if (loadedMasterScan.SiteEventHeader == null)
                {
                    loadedMasterScan.SiteEventHeader = this.SiteEventHeader;
                }
                // CSV writes a fresh file here. Because fullSiteExport is false,
                // ExtractAndWriteExportData deletes any existing file and opens a non-appending
                // writer, and a new MD5 covers only this file before the checksum line is
                // appended.
                if (fileFormat == ExportType.CSV)
                {
                    HashAlgorithm finalHash = MD5.Create();
                    finalHash.Initialize();
                    exportData = ExtractAndWriteExportData(loadedMasterScan, true, fileFormat, IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName, false, true, finalHash);

                    FinalizeAndAppendCheckSum(finalHash, IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName);
                }
                else
                {
                    // KML and spreadsheet are opened, filled and saved inside
                    // ExtractAndWriteExportData because fullSiteExport is false. Their result is
                    // null and is not checked.
                    exportData = ExtractAndWriteExportData(loadedMasterScan, true, fileFormat, IntegratedScan.ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + this.OutputFileName, false, false, null);
                }

                if ((fileFormat == ExportType.CSV) && exportData == null)
                {
                    if (cur != null)
                    {
                        cur.Dispose();
                    }
                    LoggingService.Log('E', "Extracted Export data was null so we could not continue with the data export(single file export)");
                    return false;
                }

                // Cleans up the helper streams after the save; the whole-site path does not call
                // these cleanup methods.
                if (fileFormat == ExportType.KML)
                {
                    KML.CleanupFileStreams();
                }
                else if (fileFormat == ExportType.XML_SPREADSHEET)
                {
                    ExcelManager.CleanupWorkbooks();
                }

                if (cur != null)
                {
                    cur.Dispose();
                }
                return true;
            }
        }

        /// <summary>
        /// Finishes the running MD5 and appends it to the CSV as a last "Checksum,&lt;base64&gt;"
        /// line. The label text is hashed first, so the digest covers every written line plus
        /// "\nChecksum,", and a checker must hash the file up to and including that comma. Lines
        /// "A" and "B" give "A\nB\n\nChecksum,&lt;digest&gt;". A null hasher writes nothing, and
        /// errors go to a message box.
        /// </summary>
        public static void FinalizeAndAppendCheckSum(HashAlgorithm hasher, string outputFileName)
        {
            if (hasher != null)
            {
                string checkSumLine = "\nChecksum,";
                StreamWriter writey = null;
                try
                {
                    AppendHashBlock(checkSumLine, hasher);
                    // An empty final block completes the digest, and Hash is only readable after
                    // it. MD5's 16 bytes become 24 Base64 characters.
                    hasher.TransformFinalBlock(new byte[0], 0, 0);
                    string fileHash = Convert.ToBase64String(hasher.Hash);
                    checkSumLine = checkSumLine + fileHash;

                    // Opened in append mode so the CSV content is kept; the writer is closed after
                    // the try block even when hashing or writing threw.
                    writey = new StreamWriter(outputFileName, true);
                    writey.Write(checkSumLine);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
                if (writey != null)
                {
                    writey.Close();
                }
            }
        }

        /// <summary>
        /// Base for per-format export results; it only records a grid ID, which
        /// ExtractAndWriteExportData passes as an empty string. KML and spreadsheet exports never
        /// create one.
        /// </summary>
        public class ExportDataBase
        {
            string gridID = "";
            public ExportDataBase(string id)
            {
                this.gridID = id;
            }
        }

        /// <summary>
        /// In-memory CSV buffer, filled when ExtractAndWriteExportData runs with
        /// writeToFileOnTheFly false. Every few hundred AddLine calls the current builder moves
        /// into stringBuilderElements and a new one starts, so no single StringBuilder keeps
        /// growing. The full text is the chunks in list order, followed by whatever is still in sb.
        /// </summary>
        public class ExportData_CSV : ExportDataBase
        {
            public StringBuilder sb = new StringBuilder();
            /// <summary>
            /// Counts AddLine calls since the last chunk was closed, not text lines, so a prefix
            /// added with appendLine false also counts as one call.
            /// </summary>
            int lineCount;
            public List<StringBuilder> stringBuilderElements = new List<StringBuilder>();

            public ExportData_CSV(string id, string outputFileName)
                : base(id)
            {
                lineCount = 0;
            }
                        
            /// <summary>
            /// Adds another buffer's chunks, then its unfinished builder, after this buffer's own
            /// chunks, sharing the builders by reference. This buffer's sb is left as it is, so
            /// when read as list then sb, its pending text comes after the copied text. Exceptions
            /// are swallowed.
            /// </summary>
            public void Copy(ExportData_CSV toCopy)
            {
                try
                {
                    if (toCopy.stringBuilderElements.Count > 0)
                    {
                        this.stringBuilderElements.AddRange(toCopy.stringBuilderElements.ToArray());
                    }
                    //handle whatever remains in the current stream
                    if (toCopy.sb.Length > 0)
                    {
                        this.stringBuilderElements.Add(toCopy.sb);
                    }
                }
                catch (Exception)
                {
                }
            }

            /// <summary>
            /// Appends one piece, with a line break when appendLine is true. Once lineCount exceeds
            /// 500, the piece goes into the current builder and that builder is moved into the
            /// list. The first chunk holds 502 calls and later chunks hold 501, because the counter
            /// restarts at 0 and the same call that closed the chunk bumps it to 1.
            /// </summary>
            public void AddLine(string line, bool appendLine)
            {
                try
                {
                    if (lineCount > 500)
                    {
                        if (appendLine)
                        {
                            sb.AppendLine(line);
                        }
                        else
                        {
                            sb.Append(line);
                        }
                        stringBuilderElements.Add(sb);
                        sb = new StringBuilder();
                        lineCount = 0;
                        System.GC.Collect();
                    }
                    else
                    {
                        if (appendLine)
                        {
                            sb.AppendLine(line);
                        }
                        else
                        {
                            sb.Append(line);
                        }
                    }
                }
                catch (Exception)
                {
                    // If appending throws, for example while the builder grows, the method
                    // collects garbage, appends the same piece again and closes the chunk. An
                    // exception in this retry passes to the caller.
                    System.GC.Collect();
                    if (appendLine)
                    {
                        sb.AppendLine(line);
                    }
                    else
                    {
                        sb.Append(line);
                    }
                    stringBuilderElements.Add(sb);
                    sb = new StringBuilder();
                    lineCount = 0;
                }
                lineCount++;

            }
        }

        /// <summary>
        /// Writes one loaded master scan in the chosen format. fullSiteExport true means the caller
        /// owns the output: KML and spreadsheet streams are already open per sheet, and CSV
        /// appends. With false, this method opens, fills and saves the output itself. For CSV,
        /// writeToFileOnTheFly chooses between streaming hashed lines to disk and buffering them in
        /// an ExportData_CSV. The result is the CSV buffer, or null for other formats and on
        /// failure.
        /// </summary>
        public static ExportDataBase ExtractAndWriteExportData(IntegratedScan loadedMasterScan, bool includeHeaderLabel, ExportType typeOfFileToExport, string outputFileNameAndPath, bool fullSiteExport, bool writeToFileOnTheFly, HashAlgorithm hasher)
        {
            LoggingService.Log('E', "Extracting and preparing export data for export");
            string outputFileName = outputFileNameAndPath;
            StreamWriter writey = null;
            // Streaming CSV needs a hasher, so one is created if the caller passed none; its
            // digest then stays local to this call.
            if (writeToFileOnTheFly)
            {
                if (hasher == null)
                {
                    hasher = MD5.Create();
                    hasher.Initialize();
                }
                // A single-file export starts from an empty file. A full-site export appends to
                // the file its caller already cleared, so the append flag equals fullSiteExport.
                if (!fullSiteExport)
                {
                    if (System.IO.File.Exists(outputFileName))
                    {
                        System.IO.File.Delete(outputFileName);
                    }
                }
                try
                {
                    // If the file cannot be opened, this returns null before Logger.okToSave is
                    // changed, and the caller treats that null as a CSV failure.
                    writey = new StreamWriter(outputFileName, fullSiteExport);
                }
                catch (Exception e)
                {
                    LoggingService.Log('E', "Extracting and preparing export data for export complete - error creating csv stream: " + e.Message);
                    MessageBox.Show(e.Message);
                    return null;
                }
            }

            // Held false during extraction and set back to true on every exit below, both catch
            // blocks included.
            Logger.okToSave = false;
            // Only the Init branch's integrated loop advances this counter; the failure logs
            // report it as the measurement reached.
            int measurementAtTime = 0;
            ExportDataBase dataExport = null;
            try
            {
                // Non-full-site KML and spreadsheet outputs are opened here; full-site ones were
                // opened by the caller. A CSV buffer is created for CSV whether or not lines are
                // streamed, so the CSV result is non-null on success.
                if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                {
                    if (!fullSiteExport)
                    {
                        ExcelManager.InitializeWorkbook(outputFileNameAndPath, ExcelManager.StreamType.Default, IntegratedScan.ExportTempXMLFileDirectory.ToString(), fullSiteExport);
                    }
                }
                else if (typeOfFileToExport == ExportType.KML)
                {
                    if (!fullSiteExport)
                    {
                        KML.InitializeKML(outputFileNameAndPath);
                    }
                }
                else //default to CSV
                {
                    dataExport = new ExportData_CSV("", outputFileNameAndPath);
                }
                // Full-site CSV writes a blank line and the summary header before each master
                // file's block. Single-file CSV writes the site header label instead, and a
                // single-file spreadsheet starts a Summary sheet on the Default stream.
                if (includeHeaderLabel)
                {
                    if (typeOfFileToExport == ExportType.CSV)
                    {
                        if (fullSiteExport)
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "", hasher);
                                WriteToOutputFile(writey, IntegratedScan.CSV_SummarySheet_Header_Label, hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("", true);
                                ((ExportData_CSV)dataExport).AddLine(IntegratedScan.CSV_SummarySheet_Header_Label, true);
                            }
                        }
                        else
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, IntegratedScan.CSV_Header_Label, hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine(IntegratedScan.CSV_Header_Label, true);
                            }
                        }
                    }
                    else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                    {
                        if (!fullSiteExport)
                        {
                            string[] headerValues = IntegratedScan.CSV_SummarySheet_Header_Label.Split(new char[] { ',' });
                            List<string> lHeaders = new List<string>(headerValues);

                            ExcelManager.BeginWorksheet("Summary", ExcelManager.StreamType.Default);
                            ExcelManager.SetupColumnsOnTheFly(lHeaders.Count, ExcelManager.StreamType.Default);
                            ExcelManager.AddHeaderOnTheFly(lHeaders, ExcelManager.StreamType.Default);
                        }
                    }
                }
                //start by doing a header data

                if (typeOfFileToExport == ExportType.CSV)
                {
                    // The scan's own header data row follows. Full-site CSV writes the summary row
                    // only when headers are included, while single-file CSV always writes
                    // CSV_Header_Data.
                    if (fullSiteExport)
                    {
                        if (includeHeaderLabel)
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, loadedMasterScan.CSV_SummarySheet_Header_Data, hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine(loadedMasterScan.CSV_SummarySheet_Header_Data, true);
                            }
                        }
                    }
                    else
                    {
                        if (writeToFileOnTheFly)
                        {
                            WriteToOutputFile(writey, loadedMasterScan.CSV_Header_Data, hasher);
                        }
                        else
                        {
                            ((ExportData_CSV)dataExport).AddLine(loadedMasterScan.CSV_Header_Data, true);
                        }
                    }
                }
                else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                {
                    // The summary data row is split on commas into cells. A single-file export
                    // closes its Summary sheet after this one row, while the full-site Summary
                    // sheet stays open for the next file's row.
                    string[] headerValues = loadedMasterScan.CSV_SummarySheet_Header_Data.Split(new char[] { ',' });
                    List<string> lHeaders = new List<string>(headerValues);

                    if (fullSiteExport)
                    {
                        ExcelManager.AddRowOnTheFly(lHeaders, ExcelManager.StreamType.Summary);
                    }
                    else
                    {
                        ExcelManager.AddRowOnTheFly(lHeaders, ExcelManager.StreamType.Default);
                        ExcelManager.EndWorksheet("Summary", ExcelManager.StreamType.Default);
                    }
                }
                // An "Init" event, matched in any case, exports integrated and then instant
                // measurements. Any other event exports integrated measurements and then
                // exceedance data, and for "PC" instant measurements as well.
                if (loadedMasterScan.SiteEventHeader.Event.Equals("Init", StringComparison.InvariantCultureIgnoreCase))
                {
                    //if integrated
                    if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated && loadedMasterScan.SiteEventHeader.IntegratedMeasurements.Count > 0)
                    {
                        //previously for horizontal csv we followed by a new line - is this necessary anymore
                        //for horizontal export we just want the header once - but in this case it will recur for every module type
                        if (typeOfFileToExport == ExportType.CSV)
                        {
                            // A blank CSV line separates the header block from the integrated
                            // section.
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "", hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("", true);
                            }
                        }
                        // Single-file CSV rows start with a monitoring type cell, so their header
                        // is "MONITORING TYPE," followed by the integrated label. Full-site CSV
                        // uses the generic measurement header, whose rows are built from the type
                        // text, event and grid ID passed to GetGenericMeasurementExportDataRow.
                        if (includeHeaderLabel)
                        {
                            if (typeOfFileToExport == ExportType.CSV)
                            {
                                if (fullSiteExport)
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine(String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), true);
                                    }
                                }
                                else
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, "MONITORING TYPE," + Measurement.CSV_IntegratedLabel, hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine("MONITORING TYPE,", false);
                                        ((ExportData_CSV)dataExport).AddLine(Measurement.CSV_IntegratedLabel, true);
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                            {
                                // A single-file spreadsheet tops its Integrated Measurements sheet
                                // with the site header, the site data row, a blank row and then
                                // the measurement header. Full-site exports wrote that sheet's
                                // header once at the start.
                                List<string> meastuementHeaders = Measurement.GetGenericMeasurementExportDataHeader();
                                if (!fullSiteExport)
                                {
                                    ExcelManager.BeginWorksheet("Integrated Measurements", ExcelManager.StreamType.Default);
                                    string[] siteHeaderValues = IntegratedScan.CSV_Header_Label.Split(new char[] { ',' });
                                    List<string> lsiteHeaders = new List<string>(siteHeaderValues);
                                    ExcelManager.SetupColumnsOnTheFly(lsiteHeaders.Count + meastuementHeaders.Count, ExcelManager.StreamType.Default);
                                    ExcelManager.AddHeaderOnTheFly(lsiteHeaders, ExcelManager.StreamType.Default);
                                    string[] headerValues = loadedMasterScan.CSV_Header_Data.Split(new char[] { ',' });
                                    List<string> lheaders = new List<string>(headerValues);
                                    ExcelManager.AddRowOnTheFly(lheaders, ExcelManager.StreamType.Default);
                                    ExcelManager.AddBlankLineOneTheFly(ExcelManager.StreamType.Default);
                                    ExcelManager.AddHeaderOnTheFly(meastuementHeaders, ExcelManager.StreamType.Default);                                    
                                    System.GC.Collect();
                                }
                            }
                        }

                        // The folder name is rebuilt identically for EndKMLFolder after the loop.
                        // For example, event Init and grid 3 give "Integrated Measurements: Init
                        // 3".
                        if (typeOfFileToExport == ExportType.KML)
                        {
                            KML.BeginKMLFolder("Integrated Measurements: " + loadedMasterScan.SiteEventHeader.Event + " " + loadedMasterScan.SiteEventHeader.SiteGrid.ID, "Integrated scan measurements");
                        }
                        foreach (Measurement iMeasure in loadedMasterScan.SiteEventHeader.IntegratedMeasurements)
                        {
                            // Counted before the write, so a failure is logged with the number of
                            // the measurement being written.
                            measurementAtTime++;
                            // If writing a measurement throws, the same write is tried once more
                            // after a garbage collection. A second failure goes to the outer catch
                            // and ends this file's export with a null result.
                            try
                            {
                                if (typeOfFileToExport == ExportType.CSV)
                                {
                                    if (fullSiteExport)
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            WriteToOutputFile(writey, String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), hasher);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine(String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), true);
                                        }
                                    }
                                    else
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            WriteToOutputFile(writey, "INTEGRATED READING," + iMeasure.CSV_IntegratedData, hasher);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine("INTEGRATED READING,", false);
                                            ((ExportData_CSV)dataExport).AddLine(iMeasure.CSV_IntegratedData, true);
                                        }
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                                {
                                    if (fullSiteExport)
                                    {
                                        // A false return from AddRowOnTheFly ends this measurement
                                        // loop but not the export; later sections still run.
                                        if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.IntegratedScans))
                                        {
                                            //we failed so just break
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default))
                                        {
                                            //we failed so just break
                                            break;
                                        }
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.KML)
                                {
                                    if (!KML.ImportMeasurement(iMeasure, isIntegrated: true))
                                    {
                                        //we failed so just break
                                        break;
                                    }
                                }                                
                            }
                            catch (Exception)
                            {
                                GC.Collect();
                                if (typeOfFileToExport == ExportType.CSV)
                                {
                                    if (fullSiteExport)
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            WriteToOutputFile(writey, String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), hasher);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine(String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), true);
                                        }
                                    }
                                    else
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            WriteToOutputFile(writey, "INTEGRATED READING," + iMeasure.CSV_IntegratedData, hasher);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine("INTEGRATED READING,", false);
                                            ((ExportData_CSV)dataExport).AddLine(iMeasure.CSV_IntegratedData, true);
                                        }
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                                {
                                    if (fullSiteExport)
                                    {
                                        ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.IntegratedScans);
                                    }
                                    else
                                    {
                                        ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default);
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.KML)
                                {
                                    if (!KML.ImportMeasurement(iMeasure, isIntegrated: true))
                                    {
                                        //we failed so just break
                                        break;
                                    }
                                }                                
                            }
                        }
                        if (typeOfFileToExport == ExportType.KML)
                        {
                            KML.EndKMLFolder("Integrated Measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                loadedMasterScan.SiteEventHeader.SiteGrid.ID);
                        }
                        if (!fullSiteExport && typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            ExcelManager.EndWorksheet("Integrated Measurements", ExcelManager.StreamType.Default);
                        }
                    }
                    //Moved instaneous vs integrated difference in evenTtype int because you need to know this when checking things regardless of whether its integrated or not
                    //process individual monitoring measurements
                    if (loadedMasterScan.SiteEventHeader.InstantMeasurements.Count > 0)
                    {
                        //we need this if its integrated or not

                        //for some reason we follow individual measurements with a blank line for csv
                        if (typeOfFileToExport == ExportType.CSV)
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "", hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("", true);
                            }
                        }

                        // In CSV, instant measurements get the plain measurement label when
                        // exporting a single file and the generic header for a full site. A
                        // single-file spreadsheet starts an Instant Measurements sheet here.
                        if (includeHeaderLabel)
                        {
                            if (typeOfFileToExport == ExportType.CSV)
                            {
                                if (fullSiteExport)
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine(String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), true);
                                    }
                                }
                                else //these can only be written for single site exports not full site!!
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, "MONITORING TYPE," + Measurement.CSV_Label, hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine("MONITORING TYPE,", false);
                                        ((ExportData_CSV)dataExport).AddLine(Measurement.CSV_Label, true);
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                            {
                                if (!fullSiteExport)
                                {
                                    ExcelManager.BeginWorksheet("Instant Measurements", ExcelManager.StreamType.Default);
                                    List<string> lMeasurementsHeaders = Measurement.GetGenericMeasurementExportDataHeader();
                                    ExcelManager.SetupColumnsOnTheFly(lMeasurementsHeaders.Count, ExcelManager.StreamType.Default);
                                    ExcelManager.AddHeaderOnTheFly(lMeasurementsHeaders, ExcelManager.StreamType.Default);
                                    System.GC.Collect();
                                }
                            }
                        }

                        // Basic sites have no grid in the folder name. The same integrated/basic
                        // split passes " " instead of a grid ID when building rows.
                        if (typeOfFileToExport == ExportType.KML)
                        {
                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                            {
                                KML.BeginKMLFolder("Instantaneous measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                    loadedMasterScan.SiteEventHeader.SiteGrid.ID, "Instantaneous scan measurements");
                            }
                            else
                            {
                                KML.BeginKMLFolder("Instantaneous measurements: " + loadedMasterScan.SiteEventHeader.Event, "Instantaneous scan measurements");
                            }
                        }
                        foreach (Measurement iMeasure in loadedMasterScan.SiteEventHeader.InstantMeasurements)
                        {
                            if (typeOfFileToExport == ExportType.CSV)
                            {
                                if (fullSiteExport)
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                        {
                                            WriteToOutputFile(writey, String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), hasher);
                                        }
                                        else
                                        {
                                            WriteToOutputFile(writey, String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " ").ToArray()), hasher);
                                        }
                                    }
                                    else
                                    {
                                        if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                        {
                                            ((ExportData_CSV)dataExport).AddLine(String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), true);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine(String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " ").ToArray()), true);
                                        }
                                    }
                                }
                                else
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, "INSTANTANEOUS READING," + iMeasure.CSV_Data, hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine("INSTANTANEOUS READING,", false);
                                        ((ExportData_CSV)dataExport).AddLine(iMeasure.CSV_Data, true);
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                            {
                                if (fullSiteExport)
                                {
                                    if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                    {
                                        if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.InstantScans))
                                        {
                                            //we failed so just break
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.InstantScans))
                                        {
                                            //we failed so just break
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                    {
                                        if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default))
                                        {
                                            //we failed so just break
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.Default))
                                        {
                                            //we failed so just break
                                            break;
                                        }
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.KML)
                            {
                                // Instant readings go to KML with isIntegrated false.
                                if (!KML.ImportMeasurement(iMeasure, false))
                                {
                                    //we failed so just break
                                    break;
                                }
                            }
                        }
                        if (typeOfFileToExport == ExportType.KML)
                        {
                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                            {
                                KML.EndKMLFolder("Instantaneous measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                    loadedMasterScan.SiteEventHeader.SiteGrid.ID);
                            }
                            else
                            {
                                KML.EndKMLFolder("Instantaneous measurements: " + loadedMasterScan.SiteEventHeader.Event);
                            }
                        }
                        if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            if (!fullSiteExport)
                            {
                                ExcelManager.EndWorksheet("Instant Measurements", ExcelManager.StreamType.Default);
                            }
                        }
                    }
                }
                else //equal to background, verification or exceedance
                {
                    //export integrated measurements if we have any measurements
                    if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated && loadedMasterScan.SiteEventHeader.IntegratedMeasurements.Count > 0)
                    {
                        //because other events after the init may or may not have integrated measurements the blank line and the integrated measurements header should be a single event for the whole site
                        //write a blank line
                        if (typeOfFileToExport == ExportType.CSV)
                        {
                            //Write a blank line before the first integrated monitoring type;
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "", hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("", true);
                            }
                        }
                        else if (typeOfFileToExport == ExportType.KML)
                        {
                            // In this branch the KML integrated folder is opened before the header
                            // labels are written, while CSV gets its blank line at the same point.
                            KML.BeginKMLFolder("Integrated Measurements: " + loadedMasterScan.SiteEventHeader.Event + " " + loadedMasterScan.SiteEventHeader.SiteGrid.ID, "Integrated scan measurements");
                        }
                        // The single-file spreadsheet Integrated Measurements sheet here gets only
                        // the generic measurement header, without the site rows that the Init
                        // branch adds.
                        if (includeHeaderLabel)
                        {
                            if (typeOfFileToExport == ExportType.CSV)
                            {
                                if (fullSiteExport)
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine(String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), true);
                                    }
                                }
                                else //these can only be written for single site exports not full site!!
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, "MONITORING TYPE," + Measurement.CSV_IntegratedLabel, hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine("MONITORING TYPE,", false);
                                        ((ExportData_CSV)dataExport).AddLine(Measurement.CSV_IntegratedLabel, true);
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                            {
                                if (!fullSiteExport)
                                {
                                    ExcelManager.BeginWorksheet("Integrated Measurements", ExcelManager.StreamType.Default);
                                    List<string> lMeasurementsHeaders = Measurement.GetGenericMeasurementExportDataHeader();
                                    ExcelManager.SetupColumnsOnTheFly(lMeasurementsHeaders.Count, ExcelManager.StreamType.Default);
                                    ExcelManager.AddHeaderOnTheFly(lMeasurementsHeaders, ExcelManager.StreamType.Default);
                                    System.GC.Collect();
                                }
                            }
                        }
                        foreach (Measurement iMeasure in loadedMasterScan.SiteEventHeader.IntegratedMeasurements)
                        {
                            if (typeOfFileToExport == ExportType.CSV)
                            {
                                if (fullSiteExport)
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine(String.Join(",", iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), true);
                                    }
                                }
                                else
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, "INTEGRATED READING," + iMeasure.CSV_IntegratedData, hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine("INTEGRATED READING,", false);
                                        ((ExportData_CSV)dataExport).AddLine(iMeasure.CSV_IntegratedData, true);
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                            {
                                if (fullSiteExport)
                                {
                                    if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.IntegratedScans))
                                    {
                                        //we failed so just break
                                        break;
                                    }
                                }
                                else
                                {
                                    if (!ExcelManager.AddRowOnTheFly(iMeasure.GetGenericMeasurementExportDataRow("INTEGRATED READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default))
                                    {
                                        //we failed so just break
                                        break;
                                    }
                                }
                            }
                            else if (typeOfFileToExport == ExportType.KML)
                            {
                                if (!KML.ImportMeasurement(iMeasure, isIntegrated: true))
                                {
                                    //we failed so just break
                                    break;
                                }
                            }
                        }
                        if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            if (!fullSiteExport)
                            {
                                ExcelManager.EndWorksheet("Integrated Measurements", ExcelManager.StreamType.Default);
                            }
                        }
                        else if (typeOfFileToExport == ExportType.KML)
                        {
                            KML.EndKMLFolder("Integrated Measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                    loadedMasterScan.SiteEventHeader.SiteGrid.ID);
                        }
                    }
                    //Exporting the ecxceedance instaneous readings (this uses a different data structure)
                    if (loadedMasterScan.SiteEventHeader.ExceedancePoints.Count > 0 || loadedMasterScan.SiteEventHeader.InstantMeasurements.Count > 0)
                    {                        
                        // This section runs when there are exceedance points or instant
                        // measurements. Instant measurements are only written below for "PC", so
                        // for other events with only instant measurements the section adds just a
                        // blank line, headers and an empty KML folder or sheet.
                        ExceedancePoint exceedancePoint = null;

                        if (typeOfFileToExport == ExportType.CSV)
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "", hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("", true);
                            }
                        } 
                        if (includeHeaderLabel)
                        {
                            if (typeOfFileToExport == ExportType.CSV)
                            {
                                if (fullSiteExport)
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine(String.Join(",", Measurement.GetGenericMeasurementExportDataHeader().ToArray()), true);
                                    }
                                }
                                else //these can only be written for single site exports not full site!!
                                {
                                    if (writeToFileOnTheFly)
                                    {
                                        WriteToOutputFile(writey, "MONITORING TYPE," + Measurement.CSV_Label, hasher);
                                    }
                                    else
                                    {
                                        ((ExportData_CSV)dataExport).AddLine("MONITORING TYPE,", false);
                                        ((ExportData_CSV)dataExport).AddLine(Measurement.CSV_Label, true);
                                    }
                                }
                            }
                        }

                        if(typeOfFileToExport == ExportType.KML)
                        {
                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                            {
                                KML.BeginKMLFolder("Exceedance measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                    loadedMasterScan.SiteEventHeader.SiteGrid.ID, "Exceedance measurements");
                            }
                            else
                            {
                                KML.BeginKMLFolder("Exceedance measurements: " + loadedMasterScan.SiteEventHeader.Event, "Exceedance measurements");
                            }
                        }
                        else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            if (!fullSiteExport)
                            {
                                ExcelManager.BeginWorksheet("Instant Measurements", ExcelManager.StreamType.Default);
                                List<string> lMeasurementsHeaders = Measurement.GetGenericMeasurementExportDataHeader();
                                ExcelManager.SetupColumnsOnTheFly(lMeasurementsHeaders.Count, ExcelManager.StreamType.Default);
                                ExcelManager.AddHeaderOnTheFly(lMeasurementsHeaders, ExcelManager.StreamType.Default);
                                System.GC.Collect();
                            }
                        }

                        foreach (ExceedancePoint pk in loadedMasterScan.SiteEventHeader.ExceedancePoints)
                        {
                            exceedancePoint = pk;
                            Measurement mpoint = null;
                            // Each exceedance point holds one measurement per follow-up event, and
                            // the event code picks which one is exported; for example, "2-10D"
                            // takes TenDay2. Codes match case-sensitively, and "Init" or any
                            // unlisted code leaves mpoint null.
                            switch (loadedMasterScan.SiteEventHeader.Event)
                            {
                                case "Init":
                                    break;
                                case "1-10D":
                                    mpoint = exceedancePoint.TenDay1;
                                    break;
                                case "2-10D":
                                    mpoint = exceedancePoint.TenDay2;
                                    break;
                                case "MONTH":
                                    mpoint = exceedancePoint.ThirtyDay;
                                    break;
                                case "MONTH10D":
                                    mpoint = exceedancePoint.MonthPlus10;
                                    break;
                                case "PC":
                                    mpoint = exceedancePoint.PointCheck;
                                    break;
                            }
                            // Points with no measurement for this event are skipped without
                            // writing anything.
                            if (mpoint != null)
                            {
                                if (typeOfFileToExport == ExportType.CSV)
                                {
                                    if (fullSiteExport)
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                            {
                                                WriteToOutputFile(writey, String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), hasher);
                                            }
                                            else
                                            {
                                                WriteToOutputFile(writey, String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " ").ToArray()), hasher);
                                            }
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine(String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), true);
                                        }
                                    }
                                    else
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            WriteToOutputFile(writey, "INSTANTANEOUS READING," + mpoint.CSV_Data, hasher);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine("INSTANTANEOUS READING,", false);
                                            ((ExportData_CSV)dataExport).AddLine(mpoint.CSV_Data, true);
                                        }
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                                {
                                    if (fullSiteExport)
                                    {
                                        if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.InstantScans))
                                            {
                                                //we failed so just break
                                                dataExport = null;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.InstantScans))
                                            {
                                                //we failed so just break
                                                dataExport = null;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default))
                                            {
                                                //we failed so just break
                                                dataExport = null;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.Default))
                                            {
                                                //we failed so just break
                                                dataExport = null;
                                                break;
                                            }
                                        }
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.KML)
                                {
                                    if (!KML.ImportMeasurement(mpoint, false))
                                    {
                                        //we failed so just break
                                        break;
                                    }
                                }
                            }
                        }
                        // The folder name follows the same integrated/basic split as the opening
                        // call, so the two names match.
                        if (typeOfFileToExport == ExportType.KML)
                        {
                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                            {
                                KML.EndKMLFolder("Exceedance measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                loadedMasterScan.SiteEventHeader.SiteGrid.ID);
                            }
                            else
                            {
                                KML.EndKMLFolder("Exceedance measurements: " + loadedMasterScan.SiteEventHeader.Event);
                            }
                        }
                        //Handle Point Check here
                        if (loadedMasterScan.SiteEventHeader.Event.Equals("PC", StringComparison.InvariantCultureIgnoreCase))
                        {
                            // For a point check, the scan's instant measurements follow the
                            // exceedance rows. In a single-file spreadsheet they go on the same
                            // Instant Measurements sheet, which is ended below.
                            if (typeOfFileToExport == ExportType.KML)
                            {
                                KML.BeginKMLFolder("Point Check Instantaneous measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                                   loadedMasterScan.SiteEventHeader.SiteGrid.ID, "Point Check Instantaneous scan measurements");
                            }
                            foreach (Measurement mpoint in loadedMasterScan.SiteEventHeader.InstantMeasurements)
                            {
                                if (typeOfFileToExport == ExportType.CSV)
                                {
                                    if (fullSiteExport)
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                            {
                                                WriteToOutputFile(writey, String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), hasher);
                                            }
                                            else
                                            {
                                                WriteToOutputFile(writey, String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " ").ToArray()), hasher);
                                            }
                                        }
                                        else
                                        {
                                            if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                            {
                                                ((ExportData_CSV)dataExport).AddLine(String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID).ToArray()), true);
                                            }
                                            else
                                            {
                                                ((ExportData_CSV)dataExport).AddLine(String.Join(",", mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " ").ToArray()), true);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (writeToFileOnTheFly)
                                        {
                                            WriteToOutputFile(writey, "INSTANTANEOUS READING," + mpoint.CSV_Data, hasher);
                                        }
                                        else
                                        {
                                            ((ExportData_CSV)dataExport).AddLine("INSTANTANEOUS READING,", false);
                                            ((ExportData_CSV)dataExport).AddLine(mpoint.CSV_Data, true);
                                        }
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                                {
                                    if (fullSiteExport)
                                    {
                                        if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.InstantScans))
                                            {
                                                //we failed so just break
                                                dataExport = null;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.InstantScans))
                                            {
                                                //we failed so just break
                                                dataExport = null;                                                
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default))
                                            {
                                                //we failed so just break
                                                dataExport = null;                                                
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(mpoint.GetGenericMeasurementExportDataRow("INSTANTANEOUS READING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.Default))
                                            {
                                                //we failed so just break
                                                dataExport = null;
                                                break;
                                            }
                                        }                                        
                                    }
                                }
                                else if (typeOfFileToExport == ExportType.KML)
                                {
                                    if (!KML.ImportMeasurement(mpoint, isIntegrated: false))
                                    {
                                        //we failed so just break
                                        break;
                                    }
                                }
                            }
                            if (typeOfFileToExport == ExportType.KML)
                            {
                                KML.EndKMLFolder("Point Check Instantaneous measurements: " + loadedMasterScan.SiteEventHeader.Event + " " +
                               loadedMasterScan.SiteEventHeader.SiteGrid.ID);
                            }
                        }
                        if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            if (!fullSiteExport)
                            {
                                ExcelManager.EndWorksheet("Instant Measurements", ExcelManager.StreamType.Default);
                            }
                        }
                    }
                }
                //export breadcrumbs
                if (loadedMasterScan.SiteEventHeader.PositionBreadcrumbs.Count > 0)
                {
                    // Breadcrumbs are exported for every event type, after the measurement
                    // sections. In CSV they always use the "MONITORING TYPE," breadcrumb header
                    // and the "POSITION TRACKING," row prefix, full-site exports included.
                    PositionBreadcrumb crumb = null;
                    if (typeOfFileToExport == ExportType.CSV)
                    {
                        //Write a blank line before the first breacrumb type;
                        if (writeToFileOnTheFly)
                        {
                            WriteToOutputFile(writey, "", hasher);
                        }
                        else
                        {
                            ((ExportData_CSV)dataExport).AddLine("", true);
                        }                        
                    }
                    else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                    {
                        if (!fullSiteExport)
                        {
                            ExcelManager.BeginWorksheet("Position breadcrumbs", ExcelManager.StreamType.Default);
                            ExcelManager.SetupColumnsOnTheFly(PositionBreadcrumb.GetExportDataHeader().Count, ExcelManager.StreamType.Default);
                        }
                    }
                    if (includeHeaderLabel)
                    {
                        if (typeOfFileToExport == ExportType.CSV)
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "MONITORING TYPE," + PositionBreadcrumb.CSV_Label, hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("MONITORING TYPE,", false);
                                ((ExportData_CSV)dataExport).AddLine(PositionBreadcrumb.CSV_Label, true);
                            }

                        }
                        else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            if (!fullSiteExport)
                            {
                                ExcelManager.AddHeaderOnTheFly(PositionBreadcrumb.GetExportDataHeader(), ExcelManager.StreamType.Default);
                            }
                        }
                    }
                    if (typeOfFileToExport == ExportType.KML)
                    {
                        KML.BeginKMLFolder("Position breadcrumbs: " + loadedMasterScan.SiteEventHeader.Event + " " + loadedMasterScan.SiteEventHeader.SiteGrid.ID, "Position breadcrumbs");
                    }
                    // crumb always takes the loop value; the KML branch passes pbreadCrumb
                    // directly.
                    foreach (PositionBreadcrumb pbreadCrumb in loadedMasterScan.SiteEventHeader.PositionBreadcrumbs)
                    {
                        try
                        {
                            crumb = pbreadCrumb;
                        }
                        catch (Exception)
                        {
                        }

                        if (typeOfFileToExport == ExportType.CSV)
                        {
                            if (writeToFileOnTheFly)
                            {
                                WriteToOutputFile(writey, "POSITION TRACKING," + crumb.CSV_Data, hasher);
                            }
                            else
                            {
                                ((ExportData_CSV)dataExport).AddLine("POSITION TRACKING,", false);
                                ((ExportData_CSV)dataExport).AddLine(crumb.CSV_Data, true);
                            }
                        }
                        else if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                        {
                            if (fullSiteExport)
                            {
                                if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                {
                                    if (!ExcelManager.AddRowOnTheFly(crumb.GetExportDataRow("POSITION TRACKING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.PositionBreadcrumbs))
                                    {
                                        //we failed so just break
                                        dataExport = null;
                                        break;
                                    }
                                }
                                else
                                {
                                    if (!ExcelManager.AddRowOnTheFly(crumb.GetExportDataRow("POSITION TRACKING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.PositionBreadcrumbs))
                                    {
                                        //we failed so just break
                                        dataExport = null;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                if (loadedMasterScan.SiteEventHeader.Site.UseIntegrated)
                                {
                                    if (!ExcelManager.AddRowOnTheFly(crumb.GetExportDataRow("POSITION TRACKING", loadedMasterScan.SiteEventHeader.Event, loadedMasterScan.SiteEventHeader.SiteGrid.ID), ExcelManager.StreamType.Default))
                                    {
                                        //we failed so just break
                                        dataExport = null;
                                        break;
                                    }
                                }
                                else
                                {
                                    if (!ExcelManager.AddRowOnTheFly(crumb.GetExportDataRow("POSITION TRACKING", loadedMasterScan.SiteEventHeader.Event, " "), ExcelManager.StreamType.Default))
                                    {
                                        //we failed so just break
                                        dataExport = null;
                                        break;
                                    }
                                }
                            }
                        }
                        else if (typeOfFileToExport == ExportType.KML)
                        {
                            // A false return ends the breadcrumb loop, and the folder is still
                            // closed after it.
                            if (!KML.ImportBreadCrumb(pbreadCrumb))
                            {
                                //we failed so just break
                                break;
                            }
                        }
                    }
                    if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                    {
                        if (!fullSiteExport)
                        {
                            ExcelManager.EndWorksheet("Position breadcrumbs", ExcelManager.StreamType.Default);
                        }
                    }
                    else if (typeOfFileToExport == ExportType.KML)
                    {
                        KML.EndKMLFolder("Position breadcrumbs: " + loadedMasterScan.SiteEventHeader.Event + " " + loadedMasterScan.SiteEventHeader.SiteGrid.ID);
                    }
                }
                // Background rows are read from a separate file named by BackgroundFileName, which
                // LoadSiteEventMasterScanFromFile set from a BACKGROUND reference, and they go to
                // spreadsheets only. Any error in this block is swallowed, so the rest of the
                // export still completes.
                if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                {
                    if (!string.IsNullOrEmpty(loadedMasterScan.SiteEventHeader.BackgroundFileName))
                    {
                        //check if the file exists
                        try
                        {
                            // The background file is looked up in
                            // BackgroundSummary.ExportFileDirectory, not in the master file
                            // directory.
                            string backgroundFile = BackgroundSummary.ExportFileDirectory + Path.DirectorySeparatorChar + loadedMasterScan.SiteEventHeader.BackgroundFileName;
                            if (System.IO.File.Exists(backgroundFile))
                            {
                                // The first line is read before the sheet is begun and is handled
                                // like every other line. Lines containing "MONITORING TYPE" are
                                // skipped, and each other line becomes one row split on commas, so
                                // "X,1,2" gives three cells.
                                StreamReader bstream = new StreamReader(backgroundFile);
                                String line;
                                line = bstream.ReadLine();
                                if (!fullSiteExport)
                                {
                                    ExcelManager.BeginWorksheet("Background Measurements", ExcelManager.StreamType.Default);
                                    string[] headerValues = BackgroundSummary.CSV_Label.Split(new char[] { ',' });
                                    List<string> backgroundHeaders = new List<string>(headerValues);                                    
                                    ExcelManager.SetupColumnsOnTheFly(backgroundHeaders.Count, ExcelManager.StreamType.Default);
                                    ExcelManager.AddHeaderOnTheFly(backgroundHeaders, ExcelManager.StreamType.Default);
                                }
                                
                                // Both branches read the next line, so the loop ends at end of
                                // file or when a row is refused.
                                while (line != null)
                                {
                                    if (line.Contains("MONITORING TYPE"))
                                    {//Simply skip these lines
                                        line = bstream.ReadLine();
                                    }
                                    else
                                    {
                                        string[] headerValues = line.Split(new char[] { ',' });
                                        List<string> backgroundRow = new List<string>(headerValues);
                                        
                                        if (fullSiteExport)
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(backgroundRow, ExcelManager.StreamType.Background))
                                            {
                                                //we failed so just break
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (!ExcelManager.AddRowOnTheFly(backgroundRow, ExcelManager.StreamType.Default))
                                            {
                                                //we failed so just break
                                                break;
                                            }
                                        }
                                        //now read the next line
                                        line = bstream.ReadLine();
                                    }
                                }
                                // A blank row after the background rows separates one master
                                // file's block from the next in the full-site Background sheet.
                                if (fullSiteExport)
                                {
                                    ExcelManager.AddBlankLineOneTheFly(ExcelManager.StreamType.Background);
                                }
                                else
                                {
                                    ExcelManager.AddBlankLineOneTheFly(ExcelManager.StreamType.Default);
                                    ExcelManager.EndWorksheet("Background Measurements", ExcelManager.StreamType.Default);
                                }
                                bstream.Close();
                                bstream.Dispose();
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                // Non-full-site outputs are saved here, after every section is written; full-site
                // outputs are saved by the caller after the last master file.
                if (typeOfFileToExport == ExportType.XML_SPREADSHEET)
                {
                    if (!fullSiteExport)
                    {
                        ExcelManager.SaveXMLFileStream(ExcelManager.StreamType.Default);
                    }
                }
                else if (typeOfFileToExport == ExportType.KML)
                {
                    if (!fullSiteExport)
                    {
                        KML.SaveKMLFileStream();
                    }
                }
            }            
            catch(OutOfMemoryException memException)
            {
                // Out-of-memory and other exceptions get the same handling: the result is nulled,
                // a message box is shown, Logger.okToSave is restored and measurementAtTime is
                // logged, then control falls through to close the CSV writer. C# requires the
                // narrower catch to come first.
                dataExport = null;
                MessageBox.Show(memException.Message);
                Logger.okToSave = true;
                LoggingService.Log('E', "Export: Failed at measurement " + measurementAtTime + " with exception:" + memException.Message);
            }
            catch (Exception exce)
            {
                dataExport = null;
                MessageBox.Show("Encountered an exception while trying to perform a data export:" + exce.Message);
                Logger.okToSave = true;
                LoggingService.Log('E', "Export: Failed at measurement " + measurementAtTime + " with exception:" + exce.Message);
            }
            // The CSV writer is closed on every path after it was opened, including after a caught
            // exception, so the caller can then append the checksum line.
            if (writeToFileOnTheFly)
            {
                if (writey != null)
                {
                    writey.Close();
                    LoggingService.Log('I', "Successfully extracted and saved the CSV data");
                }
            }
            Logger.okToSave = true;
            LoggingService.Log('E', "Extracting and preparing export data for export complete.");
            return dataExport;
        }

        /// <summary>
        /// Writes one line ending in a bare '\n' and feeds the same text to the running hash, which
        /// keeps the checksum in step with the file. Any exception is swallowed, so a failed write
        /// neither stops the export nor is reported.
        /// </summary>
        private static void WriteToOutputFile(StreamWriter streamWriter, string stringToWrite, HashAlgorithm hasher)
        {
            try
            {
                streamWriter.Write(stringToWrite + '\n');
                AppendHashBlock(stringToWrite + '\n', hasher);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Adds bytes to the running digest without finishing it; FinalizeAndAppendCheckSum does
        /// the finishing. Exceptions, including one from a null hasher, are swallowed.
        /// </summary>
        private static void AppendHashBlock(string str, HashAlgorithm hasher)
        {
            try
            {
                // Bytes are hashed as UTF-8, the encoding the StreamWriters write, so the sum
                // covers the same bytes that are in the file.
                byte[] barr = System.Text.Encoding.UTF8.GetBytes(str);
                // TransformBlock copies its input into the output buffer given, here barr itself,
                // and barr is not used afterwards.
                hasher.TransformBlock(barr, 0, barr.Length, barr, 0);
            }
            catch (Exception)
            {
            }
        }
        #endregion



        #region Animation Methods
        /// <summary>
        /// Each activation marks the screen as working and restarts the animation timer. The work
        /// thread is created only on the first activation, as a background thread so it does not
        /// keep the process alive.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            m_working = true;
            m_AnimationTimer.Enabled = true;
            if (m_workThread == null)
            {
                m_workThread = new Thread(new ThreadStart(DoWork));
                m_workThread.IsBackground = true;
                m_workThread.Name = this.GetType().FullName + "_DoWork";
                m_workThread.Start();
            }
        }

        /// <summary>
        /// Stops the timer and resets the frame to 0, but leaves m_working and the work thread as
        /// they are.
        /// </summary>
        protected override void OnDeactivate(EventArgs e)
        {
            base.OnDeactivate(e);
            m_AnimationTimer.Enabled = false;
            m_animationSequence = 0;
        }

        /// <summary>
        /// Backing field for m_AnimationTimer; assign through the property so the Tick handler
        /// moves with the timer.
        /// </summary>
        System.Windows.Forms.Timer withEventsField_m_AnimationTimer;
        System.Windows.Forms.Timer m_AnimationTimer
        {
            get { return withEventsField_m_AnimationTimer; }
            // Detaches Tick from the old timer before attaching it to the new one, so replacing
            // the timer never leaves two handlers firing.
            set
            {
                if (withEventsField_m_AnimationTimer != null)
                {
                    withEventsField_m_AnimationTimer.Tick -= new EventHandler(m_AnimationTimer_Tick);
                }
                withEventsField_m_AnimationTimer = value;
                if (withEventsField_m_AnimationTimer != null)
                {
                    withEventsField_m_AnimationTimer.Tick += new EventHandler(m_AnimationTimer_Tick);
                }
            }
        }

        /// <summary>
        /// Frame index for the GPS header animation. The values are 0 for idle, -1 for no or
        /// unknown signal, 1 to 15 in bands of three per signal level 0 to 4, and 21 to 25 for a
        /// steady frame when the position is floating or fixed.
        /// </summary>
        int m_animationSequence = 0;
        int m_animationLength = 3;
        /// <summary>
        /// Animates only while corrections are streaming; otherwise the frame stays 0. At signal
        /// level 2 the frames cycle 7, 8, 9, 7, because 9 is incremented to 10, which leaves the
        /// band and resets to 7. A jump from another level, such as frame 14, also lands on 7.
        /// </summary>
        private void m_AnimationTimer_Tick(object sender, EventArgs e)
        {
            if (!PositionService.StreamingCorrections)
            {
                m_animationSequence = 0;
                return;
            }

            m_animationSequence++;
            switch (PositionService.GPSSignal)
            {
                case -1:
                    m_animationSequence = -1;
                    break;
                case 0:
                    // A floating or fixed position replaces the cycle with one steady frame per
                    // level, from 21 for level 0 up to 25 for level 4.
                    if (PositionService.IsFloatingOrFixed) m_animationSequence = 21;
                    else if (m_animationSequence < 1 || m_animationSequence > 3)
                        m_animationSequence = 1;
                    break;
                case 1:
                    if (PositionService.IsFloatingOrFixed) m_animationSequence = 22;
                    else if (m_animationSequence < 4 || m_animationSequence > 6)
                        m_animationSequence = 4;
                    break;
                case 2:
                    if (PositionService.IsFloatingOrFixed) m_animationSequence = 23;
                    else if (m_animationSequence < 7 || m_animationSequence > 9)
                        m_animationSequence = 7;
                    break;
                case 3:
                    if (PositionService.IsFloatingOrFixed) m_animationSequence = 24;
                    else if (m_animationSequence < 10 || m_animationSequence > 12)
                        m_animationSequence = 10;
                    break;
                case 4:
                    if (PositionService.IsFloatingOrFixed) m_animationSequence = 25;
                    else if (m_animationSequence < 13 || m_animationSequence > 15)
                        m_animationSequence = 13;
                    break;
                default:
                    m_animationSequence = -1;
                    break;
            }

            // Once DoWork has cleared m_working, the next tick resets the frame and disables the
            // timer; the header refresh below still runs on that tick.
            if (!m_working)
            {
                m_animationSequence = 0;
                m_AnimationTimer.Enabled = false;
            }
            if(m_gps_Header != null)
            {
                m_gps_Header.Refresh();
            }
        }

        //abstractish - override in all derived classes
        protected virtual void DoWork()
        {
            // Polls Cancel once a second on the background thread and clears m_working when it
            // turns true; the next timer tick then stops the animation.
            while (!this.Cancel)
            {
                Thread.Sleep(1000);
            }
            m_working = false;

        }

        /// <summary>
        /// Read-only here; only the timer tick and OnDeactivate change the frame.
        /// </summary>
        public int AnimationSequence
        {
            get { return m_animationSequence; }
        }
        public int AnimationLength
        {
            get { return m_animationLength; }
            set { m_animationLength = value; }
        }

        /// <summary>
        /// Gets or sets the timer interval in milliseconds, so m_AnimationTimer must exist.
        /// </summary>
        public int AnimationInterval
        {
            get { return m_AnimationTimer.Interval; }
            set { this.m_AnimationTimer.Interval = value; }
        }

        bool m_working = false;
        /// <summary>
        /// Set true by OnActivated and false when DoWork sees Cancel. Setting it false from outside
        /// also stops the timer on its next tick.
        /// </summary>
        public bool IsWorking
        {
            get { return m_working; }
            set { m_working = value; }
        }

        bool m_cancel = false;
        /// <summary>
        /// DoWork reads this flag; this class never writes m_cancel.
        /// </summary>
        protected bool Cancel
        {
            get { return m_cancel; }
        }

        bool m_pauseWhenComplete = false;
        public bool PauseWhenComplete
        {
            get { return m_pauseWhenComplete; }
            set { m_pauseWhenComplete = value; }
        }

        bool m_hasError = false;
        public bool HasError
        {
            get { return m_hasError; }
            set { m_hasError = value; }
        }

        /// <summary>
        /// Looked up from "dp_Header" in InitializeData; the timer tick refreshes it only when it
        /// was found.
        /// </summary>
        UIPanel m_gps_Header;

        /// <summary>
        /// Set in InitializeData and unhooked in Dispose, as is m_actionBar.
        /// </summary>
        UIPanel m_body;
        UIPanel m_actionBar;
        /// <summary>
        /// Created on first activation and never replaced, so DoWork runs at most once per screen.
        /// </summary>
        Thread m_workThread;
        #endregion
    }
}
