// Stand-in for the PFT SSF writer (PFTSSFWriter): it keeps one open file in the directory given and
// writes a line for each position the attached receiver tracks and each feature ended. The line
// format is this stand-in's own plain text, not the real SSF format.
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using PFTGPSReceiver;

namespace PFTSSFWriter
{
    public enum SSFWriterErrorCode
    {
        SSFWriterErrorCode_NoError, SSFWriterErrorCode_Unknown, SSFWriterErrorCode_AttemptToStartFeatureBeforeAnSSFFileWasOpened,
        SSFWriterErrorCode_AttemptToStartASecondSSFFile, SSFWriterErrorCode_AttemptToStartSSFFileWithDuplicateFileName,
        SSFWriterErrorCode_AttemptToStartSSFFileFailed, SSFWriterErrorCode_AttemptToEndSSFFileFailed, SSFWriterErrorCode_AttemptToStartASecondFeature,
        SSFWriterErrorCode_AttemptToEndNonExistentFeature, SSFWriterErrorCode_AttemptToStartFeatureFailed, SSFWriterErrorCode_AttemptToEndFeatureFailed,
        SSFWriterErrorCode_AttemptToCancelFeatureFailed, SSFWriterErrorCode_AttemptToWriteToSSFFileFailed, SSFWriterErrorCode_AttemptToReadFromSSFFileFailed,
        SSFWriterErrorCode_AttemptToEndSSFFileWhenFeatureInProgress, SSFWriterErrorCode_GPSReceiverControlAlreadyDetached,
        SSFWriterErrorCode_GPSReceiverControlAlreadyAttached, SSFWriterErrorCode_SSFFileIsMoreThanAWeekOld,
        SSFWriterErrorCode_AttemptToUseCarrierLoggingWhenGNSSReceiverHasNoCarrierChannels, SSFWriterErrorCode_AntennaTablesCouldNotBeFound,
        SSFWriterErrorCode_AntennaTablesContainInvalidData, SSFWriterErrorCode_AttemptToSetAntennaTypeThatIsNotValid,
        SSFWriterErrorCode_AttemptToSetAntennaMeasurementMethodThatIsNotValid
    }

    [Guid("6A1B6F38-2C5E-4D0B-9A55-0B8D4C2E7A02")]
    public interface ISSFWriterEvents
    {
        void NewCarrierStatus(CarrierStatusCode StatusCode, int CarrierLockTime, string StatusString);
        void NewError(SSFWriterErrorCode ErrorCode, string ErrorString);
        void NewPositionLogged();
        void NewPredictedPostprocessedAccuracy(double PPA);
    }

    /// <summary>
    /// Only NewPositionLogged is ever raised in this stub, from LogPosition; the other three event
    /// methods have no caller, and nothing here starts a feature, so m_featureInProgress stays
    /// false.
    /// </summary>
    public class SSFWriter : IConnectionPointContainer
    {
        private readonly SinkList<ISSFWriterEvents> m_sinks;
        private GPSReceiver m_receiver;
        private StreamWriter m_file;
        private bool m_featureInProgress;

        public SSFWriter() { m_sinks = new SinkList<ISSFWriterEvents>(this); }

        /// <summary>
        /// No already-attached error is returned: a second call adds another handler, and
        /// m_receiver is not read again in this stub.
        /// </summary>
        public void AttachToGPSReceiverObject(GPSReceiver receiver)
        {
            m_receiver = receiver;
            receiver.PositionTracked += LogPosition;
        }

        private void LogPosition(GPSPosition position)
        {
            lock (this)
            {
                // Positions that arrive while no file is open are dropped without raising any
                // event.
                if (m_file == null)
                    return;
                m_file.WriteLine(string.Format(CultureInfo.InvariantCulture, "POSITION,{0:yyyy-MM-ddTHH:mm:ss},{1},{2},{3},{4}",
                    position.GPSTime, position.Latitude, position.Longitude, position.Altitude, position.SolutionType));
                m_file.Flush();
            }
            m_sinks.Raise(s => s.NewPositionLogged());
        }

        public SSFWriterErrorCode StartSSFFile(string directory, string fileName)
        {
            if (m_file != null) { return SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartASecondSSFFile; }
            string path = Path.Combine(directory, fileName);
            if (File.Exists(path)) { return SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartSSFFileWithDuplicateFileName; }
            return Open(path, false);
        }

        public SSFWriterErrorCode AppendSSFFile(string directory, string fileName)
        {
            if (m_file != null) { return SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartASecondSSFFile; }
            return Open(Path.Combine(directory, fileName), true);
        }

        public SSFWriterErrorCode EndSSFFile()
        {
            if (m_featureInProgress) { return SSFWriterErrorCode.SSFWriterErrorCode_AttemptToEndSSFFileWhenFeatureInProgress; }
            if (m_file == null) { return SSFWriterErrorCode.SSFWriterErrorCode_AttemptToEndSSFFileFailed; }
            lock (this)
            {
                m_file.Close();
                m_file = null;
            }
            return SSFWriterErrorCode.SSFWriterErrorCode_NoError;
        }

        public bool IsSSFFileInProgress() { return m_file != null; }

        public bool IsFeatureInProgress() { return m_featureInProgress; }

        public void EndFeature(string comment)
        {
            if (!m_featureInProgress || m_file == null) { return; }
            m_file.WriteLine("END FEATURE," + comment);
            m_file.Flush();
            m_featureInProgress = false;
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { m_sinks.Find(ref riid, out ppCP); }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }

        private SSFWriterErrorCode Open(string path, bool append)
        {
            try
            {
                m_file = new StreamWriter(path, append);
                return SSFWriterErrorCode.SSFWriterErrorCode_NoError;
            }
            catch (IOException)
            {
                return SSFWriterErrorCode.SSFWriterErrorCode_AttemptToStartSSFFileFailed;
            }
        }
    }
}
