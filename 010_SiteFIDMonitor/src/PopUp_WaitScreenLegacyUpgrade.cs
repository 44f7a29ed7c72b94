/*
 * Moves data left by the legacy installation into the new folder layout on the popup's worker
 * thread and reports progress as it goes. DoWork runs the stages in order: sites.xml, maps,
 * monitoring master data, exports, renaming the legacy folder, then user settings and uninstalling
 * the old package. Each stage is published through WaitMessageRK, WaitMessageSubText and
 * ProgressText, and Cancel is checked after each one. The recursive copy helpers never overwrite
 * existing files and skip any file that fails. The export copy first converts background CSV files
 * to a newer column layout. Afterwards the site list is reloaded and IsWorking is cleared.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.Threading;
using Norlanor;
using Norlanor.Forms;
using Microsoft.WindowsMobile.Configuration;

namespace SiteFID_Monitor
{
    public class PopUp_WaitScreenLegacyUpgrade : NorlanorPopUp_WaitScreenBase
    {
        /// <summary>
        /// Raised around the legacy folder rename and the uninstall, while the work is inside an
        /// operating system call; ShowCancelButton hides Cancel during that time.
        /// </summary>
        private bool m_InOperatingSystemWait = false;

        /// <summary>
        /// Secondary status line, such as the file being copied; each stage resets it to empty.
        /// </summary>
        private string m_WaitMessageSubText = "";
        public string WaitMessageSubText
        {
            get { return m_WaitMessageSubText; }
            set { m_WaitMessageSubText = value; }
        }

        /// <summary>
        /// Per-directory counter text such as "Copying file 3 of 12"; each directory restarts it at
        /// empty.
        /// </summary>
        private string m_ProgressText = "";
        public string ProgressText
        {
            get { return m_ProgressText; }
            set { m_ProgressText = value; }
        }

        /// <summary>
        /// Implementation specific state of the Cancel button, you can override for special conditions.
        /// </summary>
        public bool ShowCancelButton { get { return IsWorking && !InOperatingSystemWait; } }

        public bool InOperatingSystemWait
        {
            get { return m_InOperatingSystemWait; }
            set { m_InOperatingSystemWait = value; }
        }

        public PopUp_WaitScreenLegacyUpgrade(string blueprintPath) : base(blueprintPath)
        {
        }

        /// <summary>
        /// The completion message depends only on Cancel, because errors inside the stages are
        /// caught in CheckAndUpdateLegacyVersions. The site list is reloaded even after a cancel,
        /// so whatever was copied is picked up; reload failures are swallowed.
        /// </summary>
        protected override void DoWork()
        {
            WaitMessageRK = "Checking for legacy software";

            CheckAndUpdateLegacyVersions();

            if (Cancel)
            {
                CompleteMessage = "Legacy upgrade cancelled";
            }
            else
            {
                CompleteMessage = "Legacy upgrade complete";
            }

            // reload the site list
            try
            {
                LoggingService.Log('I', "LegacyUpgrade: Reloading site list");
                SiteEventService.LoadSiteList();
                LoggingService.Log('I', "LegacyUpgrade: Site list load complete");
            }
            catch (Exception)
            {
            }

            // Cleared last, so the working state ends only after the site list reload.
            IsWorking = false;
        }

        /// <summary>
        /// After each stage a set Cancel returns at once, leaving later stages undone and the
        /// status texts as they were. An exception that escapes a stage is logged and shown in a
        /// message box, which also ends the remaining stages.
        /// </summary>
        private void CheckAndUpdateLegacyVersions()
        {
            try
            {
                // Pause briefly to allow splash screen to appear and display properly
                Thread.Sleep(300);

                ProgressText = "";
                LoggingService.Log('I', "Starting Legacy upgrade check");

                // All legacy paths sit under the SiteFID_Monitor folder in the user's personal
                // documents folder; the new locations come from SiteMasterData and IntegratedScan.
                string myDocsFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                string legacySiteFID_Monitor = myDocsFolder + Path.DirectorySeparatorChar + "SiteFID_Monitor";

                string legacySitesFolderPath = myDocsFolder + Path.DirectorySeparatorChar + "SiteFID_Monitor" + Path.DirectorySeparatorChar + "MasterData" + Path.DirectorySeparatorChar + "Sites";
                string backDateSEMonitoringFilesFolderPath = myDocsFolder + Path.DirectorySeparatorChar + "SiteFID_Monitor" + Path.DirectorySeparatorChar + "MasterData" + Path.DirectorySeparatorChar + "Monitoring";
                string legacyMapsFolderPath = myDocsFolder + Path.DirectorySeparatorChar + "SiteFID_Monitor" + Path.DirectorySeparatorChar + "Maps";
                string legacyExportFolderPath = myDocsFolder + Path.DirectorySeparatorChar + "SiteFID_Monitor" + Path.DirectorySeparatorChar + "Export";

                string possibleProgFilesFolder = "Program Files" + Path.DirectorySeparatorChar + "SiteFID_Monitor";
                string newSitesFolderParentPath = SiteMasterData.BrimetoDataSystemFilesDirectory + Path.DirectorySeparatorChar + "SEMonitor";
                string newMapsFolderPath = newSitesFolderParentPath + Path.DirectorySeparatorChar + "Maps";
                string newBackDateFilesFolderPath = IntegratedScan.MasterFileDirectory.ToString();
                string newExportFolderPath = SiteMasterData.BrimetoDataUserDirectory + Path.DirectorySeparatorChar + "SEMonitor" + Path.DirectorySeparatorChar + "Export";
                string userDataFolder = SiteMasterData.ProgramDataDirectory;

                // Sites
                WaitMessageRK = "Processing sites";
                WaitMessageSubText = "";
                LoggingService.Log('I', "LegacyUpgrade: Checking sites");
                // Only sites.xml is taken from the legacy Sites folder. File.Copy without
                // overwrite throws if the new file already exists, and the catch keeps that
                // existing file.
                if (File.Exists(legacySitesFolderPath + Path.DirectorySeparatorChar + "sites.xml"))
                {
                    if (!Directory.Exists(newSitesFolderParentPath))
                    {
                        Directory.CreateDirectory(newSitesFolderParentPath);
                    }
                    try
                    {
                        // Copy the existing sites xml file
                        WaitMessageSubText = "Copying sites.xml";
                        File.Copy(legacySitesFolderPath + Path.DirectorySeparatorChar + "sites.xml", newSitesFolderParentPath + Path.DirectorySeparatorChar + "sites.xml");
                    }
                    catch (Exception)
                    {
                        // Probably the file already exists... do nothing
                    }
                }
                if (Cancel)
                {
                    return;
                }

                // Maps
                WaitMessageRK = "Processing Maps";
                WaitMessageSubText = "";
                LoggingService.Log('I', "LegacyUpgrade: Checking maps");
                // Maps are copied recursively, and files already in the new folder are left
                // untouched.
                if (Directory.Exists(legacyMapsFolderPath))
                {
                    if (!Directory.Exists(newMapsFolderPath))
                    {
                        Directory.CreateDirectory(newMapsFolderPath);
                    }
                    DirectoryCopy(legacyMapsFolderPath, newMapsFolderPath, true);
                }
                if (Cancel)
                {
                    return;
                }

                // MasterData
                WaitMessageRK = "Processing MasterData files";
                WaitMessageSubText = "";
                LoggingService.Log('I', "LegacyUpgrade: Checking MasterData files");
                // Monitoring files go to the integrated scan master directory, and top-level .xml
                // names become .exml.
                if (Directory.Exists(backDateSEMonitoringFilesFolderPath))
                {
                    if (!Directory.Exists(newBackDateFilesFolderPath))
                    {
                        Directory.CreateDirectory(newBackDateFilesFolderPath);
                    }
                    CopyAndRenameMasterDataFiles(backDateSEMonitoringFilesFolderPath, newBackDateFilesFolderPath, true);
                }
                if (Cancel)
                {
                    return;
                }

                // Export
                WaitMessageRK = "Processing Export files";
                WaitMessageSubText = "";
                LoggingService.Log('I', "LegacyUpgrade: Checking export files");
                if (Directory.Exists(legacyExportFolderPath))
                {
                    if (!Directory.Exists(newExportFolderPath))
                    {
                        Directory.CreateDirectory(newExportFolderPath);
                    }
                    // The four-argument overload also converts background CSV files in any folder
                    // named Background before copying them.
                    DirectoryCopy(legacyExportFolderPath, newExportFolderPath, true, true);
                }
                if (Cancel)
                {
                    return;
                }

                // Rename the legacy folder
                WaitMessageRK = "Performing legacy folder rename";
                WaitMessageSubText = "";
                LoggingService.Log('I', "LegacyUpgrade: Performing legacy folder rename");
                // The rename comes after all copies because every earlier stage reads from inside
                // this folder. Directory.Move throws if the target name already exists; the catch
                // then leaves the folder under its old name.
                if (Directory.Exists(legacySiteFID_Monitor))
                {
                    m_InOperatingSystemWait = true;
                    Thread.Sleep(300);
                    try
                    {
                        // The legacy data stays on the device under the new folder name.
                        Directory.Move(legacySiteFID_Monitor, legacySiteFID_Monitor + "_version 1");
                    }
                    catch (Exception)
                    {
                    }
                    m_InOperatingSystemWait = false;
                }
                if (Cancel)
                {
                    return;
                }

                // Replace the user settings from the program files settings file
                WaitMessageRK = "Copying user settings";
                WaitMessageSubText = "";
                LoggingService.Log('I', "LegacyUpgrade: Copying user settings from program files dir");
                // Runs only while the legacy program folder still holds its executable; otherwise
                // the settings replacement and the uninstall are both skipped.
                if (Directory.Exists(possibleProgFilesFolder) && File.Exists(possibleProgFilesFolder + Path.DirectorySeparatorChar + "SiteFID_Monitor.exe"))
                {
                    try
                    {
                        WaitMessageSubText = "UserSettings.xml";
                        // Current settings are kept as UserSettings.xml_bak. Any older backup is
                        // deleted first because File.Move fails when the destination exists, and
                        // moving the current file away lets the non-overwriting copy succeed.
                        if (File.Exists(userDataFolder + Path.DirectorySeparatorChar + "UserSettings.xml_bak"))
                        {
                            File.Delete(userDataFolder + Path.DirectorySeparatorChar + "UserSettings.xml_bak");
                        }
                        if (File.Exists(userDataFolder + Path.DirectorySeparatorChar + "UserSettings.xml"))
                        {
                            File.Move(userDataFolder + Path.DirectorySeparatorChar + "UserSettings.xml", userDataFolder + Path.DirectorySeparatorChar + "UserSettings.xml_bak");
                        }
                        File.Copy(possibleProgFilesFolder + Path.DirectorySeparatorChar + "UserSettings.xml", userDataFolder + Path.DirectorySeparatorChar + "UserSettings.xml", false);
                        // Reloads the settings service from the copied file. A failure anywhere in
                        // this block skips the remaining steps in it, but the uninstall below
                        // still runs.
                        UserSettingsService.Load();
                    }
                    catch (Exception)
                    {
                        // Probably the file already exists... do nothing
                    }
                    WaitMessageRK = "Uninstalling legacy software";
                    WaitMessageSubText = "";
                    LoggingService.Log('I', "LegacyUpgrade: Uninstalling legacy software");
                    // Raised before the 300 ms pause and cleared after the uninstall returns, so
                    // Cancel stays hidden for the whole call.
                    m_InOperatingSystemWait = true;
                    Thread.Sleep(300);
                    UninstallLegacySoftware();
                    m_InOperatingSystemWait = false;
                }
                LoggingService.Log('I', "LegacyUpgrade: Complete");
                WaitMessageRK = "";
                WaitMessageSubText = "";
            }
            catch (Exception ex)
            {
                LoggingService.Log('I', "LegacyUpgrade: encountered an error:" + ex.Message);
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Builds a provisioning document with an UnInstall characteristic for the legacy package
        /// and passes it to ConfigurationManager.ProcessConfiguration to carry out the removal. It
        /// then moves the named shortcut from the Programs folder up to the Start Menu root;
        /// shortcut errors are ignored.
        /// </summary>
        private void UninstallLegacySoftware()
        {
            XmlDocument installDoc = new XmlDocument();
            //The script will only remove the latest installed version. Legacy versions will still be on the device

            string uninstallScript = "<wap-provisioningdoc>";
            uninstallScript += "<characteristic type=\"UnInstall\">";
            uninstallScript += "<characteristic type=\"Brimeto SiteFID Monitor\">";
            uninstallScript += "<parm name=\"uninstall\" value=\"1\"/>";
            uninstallScript += "</characteristic>";
            uninstallScript += "</characteristic>";
            uninstallScript += "</wap-provisioningdoc>";

            installDoc.LoadXml(uninstallScript);
            ConfigurationManager.ProcessConfiguration(installDoc, false);
            try
            {
                string startupShortcutPath = "Windows" + Path.DirectorySeparatorChar + "Start Menu" + Path.DirectorySeparatorChar + "Programs" + Path.DirectorySeparatorChar + "Brimeto cEnvironment.lnk";
                string destFilePath = "Windows" + Path.DirectorySeparatorChar + "Start Menu" + Path.DirectorySeparatorChar + "Brimeto cEnvironment.lnk";
                // The shortcut moves only when the Start Menu root has none, because File.Move
                // cannot overwrite.
                if ((File.Exists(destFilePath) == false) && (File.Exists(startupShortcutPath) == true))
                {
                    File.Move(startupShortcutPath, destFilePath);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Recursive copy without overwrite. The progress counter restarts for each directory, and
        /// Cancel is checked before every file and after every subdirectory. A file that fails to
        /// copy, including one already at the destination, is skipped silently. A missing source
        /// returns at once with the sub text still set.
        /// </summary>
        private void DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            WaitMessageSubText = "Determining files to be copied from \"" + dir.Name + "\"";
            ProgressText = "";

            if (!dir.Exists)
            {
                return;
            }

            DirectoryInfo[] dirs = dir.GetDirectories();

            // If the destination directory doesn't exist, create it. 
            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }

            // Get the file contents of the directory to copy.
            FileInfo[] files = dir.GetFiles();
            int fileCount = files.Length;
            int currentFileSequence = 0;
            foreach (FileInfo file in files)
            {
                // Create the path to the new copy of the file.
                string temppath = Path.Combine(destDirName, file.Name);
                if (Cancel)
                {
                    return;
                }

                // Copy the file.
                try
                {
                    WaitMessageSubText = file.Name;
                    currentFileSequence++;
                    ProgressText = string.Format("Copying file {0} of {1}", currentFileSequence, fileCount);
                    file.CopyTo(temppath, false);
                }
                catch (Exception)
                {
                }
            }

            // If copying subdirectories, copy them and their contents to new location. 
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    // Create the path to the new copy of the file.
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    // Cancel is checked after each subdirectory returns, so a cancel deep in the
                    // tree also stops the outer levels.
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                    if (Cancel)
                    {
                        return;
                    }
                }
            }

            WaitMessageSubText = "";
            ProgressText = "";
        }

        /// <summary>
        /// Works like the three-argument copy, but every recursive call passes true. Any folder
        /// named Background at any depth therefore has its BACKGROUND*.csv files converted first.
        /// </summary>
        private void DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs, bool lookoutForBackground)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            WaitMessageSubText = "Determining files to be copied from \"" + dir.Name + "\"";
            ProgressText = "";

            if (!dir.Exists)
            {
                return;
            }

            DirectoryInfo[] dirs = dir.GetDirectories();

            // If the destination directory doesn't exist, create it. 
            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }
            // The conversion rewrites files in the source folder itself, and the file list is read
            // afterwards, so both the converted CSVs and the _version_1 originals are copied.
            if ((lookoutForBackground == true) && (dir.Name == "Background"))
            {
                ExtractAndUpgradeBackgroundFiles(dir.FullName);
            }

            // Get the file contents of the directory to copy.
            FileInfo[] files = dir.GetFiles();
            int fileCount = files.Length;
            int currentFileSequence = 0;
            foreach (FileInfo file in files)
            {
                // Create the path to the new copy of the file.
                string temppath = Path.Combine(destDirName, file.Name);
                if (Cancel)
                {
                    return;
                }

                // Copy the file.
                try
                {
                    WaitMessageSubText = file.Name;
                    currentFileSequence++;
                    ProgressText = string.Format("Copying file {0} of {1}", currentFileSequence, fileCount);
                    file.CopyTo(temppath, false);
                }
                catch (Exception)
                {
                }
            }

            // If copying subdirectories, copy them and their contents to new location. 
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    // Create the path to the new copy of the file.
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs, true);
                    if (Cancel)
                    {
                        return;
                    }
                }
            }

            WaitMessageSubText = "";
            ProgressText = "";
        }

        /// <summary>
        /// Both write helpers swallow stream errors, so a failed write only shortens the output
        /// line and does not stop the conversion. This one ends the line with a newline character.
        /// </summary>
        private void WriteToOutputFile(StreamWriter streamWriter, string stringToWrite)
        {
            try
            {
                streamWriter.Write(stringToWrite + "\n");
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Writes the text with no line terminator, so consecutive calls build one CSV row.
        /// </summary>
        private void AppendToOutputFile(StreamWriter streamWriter, string stringToAppend)
        {
            try
            {
                streamWriter.Write(stringToAppend);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Converts each BACKGROUND*.csv in the folder. Rows go to the file name plus _temp, after
        /// BackgroundSummary.CSV_Label. Then the original is renamed to name_version_1 and the temp
        /// file takes the original name. A file whose writer cannot be created is reported and left
        /// as it is. A failure opening a reader ends the loop through the outer catch, which only
        /// logs.
        /// </summary>
        private void ExtractAndUpgradeBackgroundFiles(string backgroundFolderPath)
        {
            string[] backgroundFiles = System.IO.Directory.GetFiles(backgroundFolderPath, "BACKGROUND*.csv");

            try
            {
                // Returns at once when no file matches.
                if (backgroundFiles.Count() == 0)
                {
                    return;
                }

                string streamFileName = "";
                StreamWriter streamWriter = null;
                StreamReader streamReader = null;

                foreach (string aBackgroundFile in backgroundFiles)
                {
                    streamFileName = aBackgroundFile + "_temp";
                    try
                    {
                        // Passing false truncates any _temp file left from an earlier attempt.
                        streamWriter = new StreamWriter(streamFileName, false);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.Log('E', "Extracting and preparing export data for export complete - error creating csv stream: " + ex.Message);
                        System.Windows.Forms.MessageBox.Show(ex.Message);
                        continue;
                    }
                    // The new label line comes first, in place of the old header rows skipped
                    // below.
                    WriteToOutputFile(streamWriter, BackgroundSummary.CSV_Label);
                    streamReader = new StreamReader(aBackgroundFile);

                    try
                    {
                        string textLine;
                        while ((textLine = streamReader.ReadLine()) != null)
                        {
                            string[] stringArrayToConvert = textLine.Split(Convert.ToChar(","));
                            // Old header rows are recognised by an empty first field followed by
                            // OPERATOR NAME and INSTRUMENT ID, and are dropped.
                            if (((stringArrayToConvert.Length > 3) && (stringArrayToConvert[0] == "")) && ((stringArrayToConvert[1] == "OPERATOR NAME") && (stringArrayToConvert[2] == "INSTRUMENT ID")))    // header
                            {
                                continue;
                            }
                            else if (stringArrayToConvert.Length >= 21)
                            {
                                // Old columns are reordered into the new layout. Five "N/A" fields
                                // fill columns the old file lacks, and old fields 1 and 3 go last;
                                // the last field ends the row's line.
                                AppendToOutputFile(streamWriter, stringArrayToConvert[4] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[0] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[2] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[12] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[5] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[6] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[7] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[8] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[9] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[10] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[11] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[13] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[14] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[15] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[16] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[17] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[18] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[19] + ",");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[20] + ",");
                                AppendToOutputFile(streamWriter, "N/A,");
                                AppendToOutputFile(streamWriter, "N/A,");
                                AppendToOutputFile(streamWriter, "N/A,");
                                AppendToOutputFile(streamWriter, "N/A,");
                                AppendToOutputFile(streamWriter, "N/A,");
                                AppendToOutputFile(streamWriter, stringArrayToConvert[1] + ",");
                                WriteToOutputFile(streamWriter, stringArrayToConvert[3]);
                            }
                        }
                    }
                    finally
                    {
                        // Both streams are closed before the renames below, which need the files
                        // free.
                        if (streamReader != null)
                            streamReader.Dispose();
                    }
                    if (streamWriter != null)
                    {
                        // Closing flushes the converted rows into the temp file; the success line
                        // is logged even when short rows were dropped.
                        streamWriter.Close();
                        LoggingService.Log('I', "Successfully extracted and saved upgraded background file:" + aBackgroundFile);
                    }
                    try
                    {
                        // A _version_1 file from an earlier conversion is deleted because
                        // File.Move does not overwrite. If either move fails, the user is told and
                        // the loop continues; the temp file may then stay beside the original.
                        if (System.IO.File.Exists(aBackgroundFile + "_version_1"))
                        {
                            System.IO.File.Delete(aBackgroundFile + "_version_1");
                        }
                        System.IO.File.Move(aBackgroundFile, aBackgroundFile + "_version_1");
                        // Removing "_temp" gives back the original name, so the converted file
                        // takes its place.
                        System.IO.File.Move(streamFileName, streamFileName.Replace("_temp", ""));
                    }
                    catch (Exception ex)
                    {
                        // We failed some how to replace the original file and delete the version_1 file
                        MessageBox.Show("Encountered an error while trying to upgrade the background files. " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', "Encountered an error while trying to upgrade background file:" + ex.Message);
            }
        }

        /// <summary>
        /// Works like DirectoryCopy, but top-level files whose extension contains .xml are copied
        /// with .xml replaced by .exml; for example, site.xml becomes site.exml. Cancel is checked
        /// before each file and each subdirectory.
        /// </summary>
        private void CopyAndRenameMasterDataFiles(string sourceDirName, string destDirName, bool copySubDirs)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            WaitMessageSubText = "Determining files to be copied from \"" + dir.Name + "\"";
            ProgressText = "";

            DirectoryInfo[] dirs = dir.GetDirectories();

            if (!dir.Exists)
            {
                return;
            }

            // If the destination directory doesn't exist, create it. 
            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }

            // Get the file contents of the directory to copy.
            FileInfo[] files = dir.GetFiles();
            int fileCount = files.Length;
            int currentFileSequence = 0;
            foreach (FileInfo file in files)
            {
                if (Cancel)
                {
                    return;
                }
                // Create the path to the new copy of the file.
                string temppath = Path.Combine(destDirName, file.Name);
                if (file.Extension.Contains(".xml"))
                {
                    // xml files need to be renamed to exml
                    temppath = Path.Combine(destDirName, file.Name.Replace(".xml", ".exml"));
                }

                // Copy the file.
                try
                {
                    WaitMessageSubText = file.Name;
                    currentFileSequence++;
                    ProgressText = string.Format("Copying file {0} of {1}", currentFileSequence, fileCount);

                    // Without overwrite, an .exml already at the destination makes this throw; the
                    // catch skips that file.
                    file.CopyTo(temppath, false);

                }
                catch (Exception)
                {

                }
            }

            // If copying subdirectories, copy them and their contents to new location. 
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    if (Cancel)
                    {
                        return;
                    }
                    // Create the path to the new copy of the file.
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    // Subdirectories go through the plain copy, so .xml files below the top level
                    // keep their extension.
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                }
            }

            WaitMessageSubText = "";
            ProgressText = "";
        }
    }
}
