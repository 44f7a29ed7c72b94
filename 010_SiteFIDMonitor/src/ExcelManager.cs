/*
 * Builds an Excel XML spreadsheet workbook (the urn:schemas-microsoft-com:office:spreadsheet
 * format) by writing text lines into up to six StreamWriters held in static fields, one per
 * StreamType. InitializeWorkbook deletes and reopens five section files in a temporary folder,
 * plus a main writer on either a temporary file or the workbook path, and writes the XML prolog,
 * root element and one style into the chosen stream. Callers then emit worksheets into any stream
 * with BeginWorksheet, SetupColumnsOnTheFly, AddHeaderOnTheFly, AddRowOnTheFly and EndWorksheet,
 * and close streams with SaveXMLFileStream. ConcatenateAndSaveXMLWorkbook joins the main file and
 * the five section files, in a fixed order, into the workbook file and then disposes every writer.
 * All state is static and shared, so only one workbook can be in progress at a time.
 */
using System;
using System.Collections.Generic;
using System.IO;


namespace SiteFID_Monitor
{
    public class ExcelManager
    {
        /// <summary>
        /// Each value selects one static writer in WriteToFileStream and CloseStream; Default
        /// selects fileStream, the main output.
        /// </summary>
        public enum StreamType { Summary, IntegratedScans, InstantScans, PositionBreadcrumbs, Background, Default }
        //Let the Class know about the name of the workbook to save
        public static string WorkbookFileName = "myExcelWorkbook.xml";
        /// <summary>
        /// Main writer: opened on mainTempFile for a full-site export, otherwise directly on
        /// WorkbookFileName; its file is the first part of the concatenated workbook.
        /// </summary>
        public static StreamWriter fileStream = null;
        /// <summary>
        /// Section writers, each opened in append mode on its own temporary file by
        /// InitializeWorkbook; null before initialization and after CleanupWorkbooks.
        /// </summary>
        public static StreamWriter summaryFileStream = null;
        public static StreamWriter integratedFileStream = null;
        public static StreamWriter instantFileStream = null;
        public static StreamWriter positionsFileStream = null;
        public static StreamWriter backgroundFileStream = null;
        
        /// <summary>
        /// Set by InitializeWorkbook and read again by ConcatenateAndSaveXMLWorkbook, so both must
        /// see the same folder; paths are built by joining it with the separator character.
        /// </summary>
        public static string temporaryFolder = "";
        
        /// <summary>
        /// Every one of these six temporary file names is deleted on initialization and read back
        /// during concatenation.
        /// </summary>
        public const string summaryTempFileName = "summaryTempFile.xml";
        public const string integratedScansTempFileName = "integratedScansTempFile.xml";
        public const string instantScansTempFileName = "instantScansTempFile.xml";
        public const string positionBreadcrumbsTempFileName = "positionBreadcrumbsTempFile.xml";
        public const string backgroundTempFileName = "backgroundsTempFile.xml";
        public const string mainTempFile = "mainTempFile.xml";
        
        /// <summary>
        /// Records the name passed to the most recent BeginWorksheet call.
        /// </summary>
        public static string lastStartedWorksheetName = "";

        /// <summary>
        /// Disposing each writer flushes its buffered lines to disk and releases the file. Setting
        /// the fields to null afterwards means any later WriteToFileStream call throws a
        /// NullReferenceException until InitializeWorkbook runs again.
        /// </summary>
        public static void CleanupWorkbooks()
        {
            if (summaryFileStream != null)
            {
                summaryFileStream.Dispose();
            }
            if (integratedFileStream != null)
            {
                integratedFileStream.Dispose();
            }
            if (instantFileStream != null)
            {
                instantFileStream.Dispose();
            }
            if (positionsFileStream != null)
            {
                positionsFileStream.Dispose();
            }
            if (backgroundFileStream != null)
            {
                backgroundFileStream.Dispose();
            }
            if (fileStream != null)
            {
                fileStream.Dispose();
            }
            
            summaryFileStream = null;
            integratedFileStream = null;
            instantFileStream = null;
            positionsFileStream = null;
            backgroundFileStream = null;
            fileStream = null;
            GC.Collect();
        }
        
        /// <summary>
        /// Must be called before any write, because every writer starts as null.
        /// </summary>
        public static void InitializeWorkbook(string name, StreamType streamType, string tempFolderName, bool fullSiteExport)
        {
            //Set the name of the workbook
            WorkbookFileName = name;
            temporaryFolder = tempFolderName;
            //Create a new output file that we write to, if one already exists, overwrite it
            if (!(Directory.Exists(tempFolderName)))
            {
                Directory.CreateDirectory(tempFolderName);
            }

            // Writers from an earlier run are disposed first, because a file still held open by a
            // writer could not be deleted below.
            CleanupWorkbooks();

            // Deleting matters because the section writers open in append mode; without it, text
            // from the previous run would stay at the front of each section file.
            if (File.Exists(tempFolderName + Path.DirectorySeparatorChar + summaryTempFileName))
            {
                File.Delete(tempFolderName + Path.DirectorySeparatorChar + summaryTempFileName);
            }
            if (File.Exists(tempFolderName + Path.DirectorySeparatorChar + integratedScansTempFileName))
            {
                File.Delete(tempFolderName + Path.DirectorySeparatorChar + integratedScansTempFileName);
            }
            if (File.Exists(tempFolderName + Path.DirectorySeparatorChar + instantScansTempFileName))
            {
                File.Delete(tempFolderName + Path.DirectorySeparatorChar + instantScansTempFileName);
            }
            if (File.Exists(tempFolderName + Path.DirectorySeparatorChar + positionBreadcrumbsTempFileName))
            {
                File.Delete(tempFolderName + Path.DirectorySeparatorChar + positionBreadcrumbsTempFileName);
            }
            if (File.Exists(tempFolderName + Path.DirectorySeparatorChar + backgroundTempFileName))
            {
                File.Delete(tempFolderName + Path.DirectorySeparatorChar + backgroundTempFileName);
            }
            if (File.Exists(tempFolderName + Path.DirectorySeparatorChar + mainTempFile))
            {
                File.Delete(tempFolderName + Path.DirectorySeparatorChar + mainTempFile);
            }

            if (summaryFileStream != null)
            {
                summaryFileStream.Dispose();
            }
            if (integratedFileStream != null)
            {
                integratedFileStream.Dispose();
            }
            if (instantFileStream != null)
            {
                instantFileStream.Dispose();
            }
            if (positionsFileStream != null)
            {
                positionsFileStream.Dispose();
            }
            if (backgroundFileStream != null)
            {
                backgroundFileStream.Dispose();
            }
            if (fileStream != null)
            {
                fileStream.Dispose();
            }

            // The append flag has no effect on content here, since the files were just deleted;
            // each section file starts empty.
            summaryFileStream = new StreamWriter(tempFolderName + Path.DirectorySeparatorChar + summaryTempFileName, true);
            integratedFileStream = new StreamWriter(tempFolderName + Path.DirectorySeparatorChar + integratedScansTempFileName, true);
            instantFileStream = new StreamWriter(tempFolderName + Path.DirectorySeparatorChar + instantScansTempFileName, true);
            positionsFileStream = new StreamWriter(tempFolderName + Path.DirectorySeparatorChar + positionBreadcrumbsTempFileName, true);
            backgroundFileStream = new StreamWriter(tempFolderName + Path.DirectorySeparatorChar + backgroundTempFileName, true);

            if (fullSiteExport == true)
            {
                // Opened without the append flag, so any existing main temporary file is
                // overwritten.
                fileStream = new StreamWriter(tempFolderName + Path.DirectorySeparatorChar + mainTempFile);
            }
            else
            {
                // Without a full-site export, the main writer writes straight to the workbook path
                // and overwrites it.
                fileStream = new StreamWriter(WorkbookFileName);
            }
            //Set up so Excel knows what data this file is
            WriteToFileStream("<?xml version=\"1.0\" encoding=\"utf-8\"?>", streamType);
            // The prolog, root and styles go only to the stream named by streamType. For the
            // concatenated file to be one document, this has to be the stream that comes first in
            // concatenation order. Style ID "1", a bold blue font, is the style AddHeaderOnTheFly
            // applies to header rows.
            WriteToFileStream("<ss:Workbook xmlns:ss=\"urn:schemas-microsoft-com:office:spreadsheet\">", streamType);
            WriteToFileStream("<ss:Styles>", streamType);
            WriteToFileStream("<ss:Style ss:ID=\"1\">", streamType);
            WriteToFileStream("<ss:Font ss:Bold=\"1\" ss:Color=\"Blue\" />", streamType);
            WriteToFileStream("</ss:Style>", streamType);
            WriteToFileStream("</ss:Styles>", streamType);
        }

        /// <summary>
        /// Writes one line to the selected writer's buffer; text reaches disk only on flush, close
        /// or dispose. Writing to a writer that is null or already closed throws an exception.
        /// </summary>
        public static void WriteToFileStream(string stringToWrite, StreamType streamType)
        {
            switch (streamType)
            {
                case StreamType.Summary:
                    summaryFileStream.WriteLine(stringToWrite);
                    break;
                case StreamType.IntegratedScans:
                    integratedFileStream.WriteLine(stringToWrite);
                    break;
                case StreamType.InstantScans:
                    instantFileStream.WriteLine(stringToWrite);
                    break;
                case StreamType.PositionBreadcrumbs:
                    positionsFileStream.WriteLine(stringToWrite);
                    break;
                case StreamType.Background:
                    backgroundFileStream.WriteLine(stringToWrite);
                    break;
                case StreamType.Default:
                    fileStream.WriteLine(stringToWrite);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Close flushes the writer and releases its file but leaves the field non-null. A later
        /// Dispose in CleanupWorkbooks is then harmless, while a later write fails.
        /// </summary>
        public static void CloseStream(StreamType streamType)
        {
            switch (streamType)
            {
                case StreamType.Summary:
                    if (summaryFileStream != null)
                    {
                        summaryFileStream.Close();
                    }
                    break;
                case StreamType.IntegratedScans:
                    if (integratedFileStream != null)
                    {
                        integratedFileStream.Close();
                    }
                    break;
                case StreamType.InstantScans:
                    if (instantFileStream != null)
                    {
                        instantFileStream.Close();
                    }
                    break;
                case StreamType.PositionBreadcrumbs:
                    if (positionsFileStream != null)
                    {
                        positionsFileStream.Close();
                    }
                    break;
                case StreamType.Background:
                    if (backgroundFileStream != null)
                    {
                        backgroundFileStream.Close();
                    }
                    break;
                case StreamType.Default:
                    if (fileStream != null)
                    {
                        fileStream.Close();
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Appends the root closing tag and then closes the stream. A stream must be closed before
        /// ConcatenateAndSaveXMLWorkbook reads its file, because buffered lines reach the file only
        /// on flush.
        /// </summary>
        public static void SaveXMLFileStream(StreamType streamType)
        {
            WriteToFileStream("</ss:Workbook>", streamType);
            //This will close the stream if it is open and Resave a closed one with all the appened info from above.  The Stream needs to be open to start with
            CloseStream(streamType);
        }

        /// <summary>
        /// FileMode.Create creates the output or truncates an existing one, then copies each input
        /// byte for byte in argument order. A missing input throws FileNotFoundException partway
        /// through, leaving a partial output file.
        /// </summary>
        public static void ConcatenateFiles(string outputFile, params string[] inputFiles)
        {
            using (Stream output = File.Open(outputFile, FileMode.Create))
                foreach (var inputFile in inputFiles)
                    using (Stream input = File.OpenRead(inputFile))
                        CopyStream(input, output);
        }

        /// <summary>
        /// Copies in 8192-byte chunks until Read returns 0, writing only the bytes actually read.
        /// For example, a 20000-byte input is written as 8192, 8192 and 3616 bytes.
        /// </summary>
        private static void CopyStream(Stream input, Stream output)
        {
            byte[] buffer = new byte[8192];

            int bytesRead;
            while ((bytesRead = input.Read(buffer, 0, buffer.Length)) > 0)
                output.Write(buffer, 0, bytesRead);
        }

        /// <summary>
        /// The result is the main temporary file followed by the summary, integrated-scan,
        /// instant-scan, position and background files, in that order. Content written to those
        /// section streams therefore appears after the main content in the workbook.
        /// </summary>
        public static void ConcatenateAndSaveXMLWorkbook()
        {
            ConcatenateFiles(WorkbookFileName,
                             temporaryFolder + Path.DirectorySeparatorChar + mainTempFile,
                             temporaryFolder + Path.DirectorySeparatorChar + summaryTempFileName,
                             temporaryFolder + Path.DirectorySeparatorChar + integratedScansTempFileName,
                             temporaryFolder + Path.DirectorySeparatorChar + instantScansTempFileName,
                             temporaryFolder + Path.DirectorySeparatorChar + positionBreadcrumbsTempFileName,
                             temporaryFolder + Path.DirectorySeparatorChar + backgroundTempFileName);

            // Concatenation does not delete the temporary files; they stay in the folder until the
            // next InitializeWorkbook removes them.
            CleanupWorkbooks();
        }

        /// <summary>
        /// Opens a worksheet and its table on the given stream. It must be matched by EndWorksheet
        /// on the same stream, with columns and rows written in between.
        /// </summary>
        public static void BeginWorksheet(string name, StreamType streamType)
        {
            lastStartedWorksheetName = name;
            WriteToFileStream("<ss:Worksheet ss:Name=\"" + name + "\">", streamType);
            WriteToFileStream("<ss:Table>", streamType);
        }

        /// <summary>
        /// Closes the table and worksheet opened by the most recent BeginWorksheet on this stream.
        /// </summary>
        public static void EndWorksheet(string name, StreamType streamType)
        {
            WriteToFileStream("</ss:Table>", streamType);
            WriteToFileStream("</ss:Worksheet>", streamType);
        }

        /// <summary>
        /// Writes one empty row element, which shows as a blank row in the sheet.
        /// </summary>
        public static void AddBlankLineOneTheFly(StreamType streamType)
        {
            WriteToFileStream("<ss:Row />", streamType);
        }

        /// <summary>
        /// Writes count column definitions, each 80 wide; they belong after BeginWorksheet and
        /// before the first row. A count of zero or less writes nothing.
        /// </summary>
        public static void SetupColumnsOnTheFly(int count, StreamType streamType)
        {
            //Setup the Schema
            for (int i = 0; i < count; ++i)
            {
                WriteToFileStream("<ss:Column ss:Width=\"80\" />", streamType);
            }
        }

        /// <summary>
        /// Writes one row using style "1" from InitializeWorkbook, with one string cell per header
        /// value. Any exception becomes a false return; for example, a null list fails in the
        /// foreach after the row's opening tag is already written, leaving a partial row.
        /// </summary>
        public static bool AddHeaderOnTheFly(List<string> header, StreamType streamType)
        {
            bool success = true;
            try
            {
                WriteToFileStream("<ss:Row ss:StyleID=\"1\">", streamType);
                foreach (var value in header)
                {
                    WriteToFileStream("<ss:Cell>", streamType);
                    WriteToFileStream("<ss:Data ss:Type=\"String\">" + value + "</ss:Data>", streamType);
                    WriteToFileStream("</ss:Cell>", streamType);
                }
                WriteToFileStream("</ss:Row>", streamType);
            }
            catch (System.OutOfMemoryException)
            {
                GC.Collect();
                success = false;
            }
            catch (Exception)
            {
                success = false;
            }
            return success;
        }

        /// <summary>
        /// A null list returns false before anything is written. Each value is passed through
        /// SecurityElement.Escape, which replaces XML special characters with entities, so "a&lt;b"
        /// is written as "a&amp;lt;b".
        /// </summary>
        public static bool AddRowOnTheFly(List<string> rowData, StreamType streamType)
        {
            if(rowData == null)
                return false;

            // This opening tag is written outside the try block, so an exception here reaches the
            // caller instead of becoming a false return.
            WriteToFileStream("<ss:Row>", streamType);
            bool success = true;
            try
            {
                foreach (var value in rowData)
                {
                    WriteToFileStream("<ss:Cell>", streamType);
                    WriteToFileStream("<ss:Data ss:Type=\"String\">" + System.Security.SecurityElement.Escape(value) + "</ss:Data>", streamType);
                    WriteToFileStream("</ss:Cell>", streamType);
                }
                WriteToFileStream("</ss:Row>", streamType);
            }
            catch (System.OutOfMemoryException)
            {
                GC.Collect();
                success = false;
                // Unlike other exceptions, which yield false, an out-of-memory error is rethrown
                // to the caller after collection, with a message that includes rowData.ToString().
                throw new OutOfMemoryException(string.Format("Encountered an out of memory error for the row info:{0}", rowData.ToString()));
            }
            catch (Exception)
            {
                success = false;
            }
            return success;
        }
    }
}
