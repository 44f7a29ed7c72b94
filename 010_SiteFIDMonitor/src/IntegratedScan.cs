/*
 * Builds a scan's record around one SiteEventHeader, which holds the measurement lists, exceedance
 * points and breadcrumbs; the methods here add to those lists, save the object with XmlSerializer
 * and export it as CSV. Most members read the header without checking it, so it must be set first,
 * either directly or by FromXML; only ClearForFollowUp checks it for null. ToXML takes m_saveLock
 * and then the breadcrumb list's lock, and AddPositionBreadcrumb and ExportToCSV take that same
 * list lock. Because of this, adding a breadcrumb through this class and walking the path never
 * overlap. Instant and integrated measurements share one numbering through NextMeasurementID.
 */
using System;
using System.IO;
using System.Text;
using System.Xml.Serialization;

namespace SiteFID_Monitor
{
    /// <summary>
    /// A scan of a site for one period and event, kept in memory while it runs and saved as a
    /// master file (MasterFileDirectory/&lt;MasterFileName&gt;.exml). Measurements are numbered as
    /// they are added. An exceeding instantaneous measurement of an Init or PC scan makes a new
    /// exceedance point; a follow-up's measurement goes to the nearest exceedance point that has
    /// none yet for its event.
    /// </summary>
    public class IntegratedScan
    {
        private SiteEventHeader m_SiteEventHeader;
        /// <summary>
        /// Keeps an autosave and an explicit save of the same scan from writing the master file at
        /// the same time.
        /// </summary>
        private readonly object m_saveLock = new object();

        public SiteEventHeader SiteEventHeader
        {
            get { return m_SiteEventHeader; }
            set { m_SiteEventHeader = value; }
        }

        /// <summary>
        /// Not saved, so a scan read back by FromXML starts with false.
        /// </summary>
        [XmlIgnore]
        public bool IsRunning { get; set; }

        /// <summary>The mean of the integrated measurements that have a reading, 0 without one.</summary>
        [XmlIgnore]
        public double IntegratedPPM
        {
            get
            {
                double total = 0;
                int count = 0;
                foreach (Measurement m in m_SiteEventHeader.IntegratedMeasurements)
                {
                    // double.MinValue marks a measurement without a reading. For example, PPMs 4,
                    // MinValue and 6 give (4 + 6) / 2 = 5.
                    if (m.PPM != double.MinValue)
                    {
                        total += m.PPM;
                        count++;
                    }
                }
                // With no readings at all this returns 0 rather than the NaN of 0 / 0.
                return count == 0 ? 0 : total / count;
            }
        }

        /// <summary>
        /// The value is a string path typed as object, and callers join it with +. Each read
        /// creates the folder if it is missing, so a caller can write to it at once.
        /// </summary>
        public static object MasterFileDirectory
        {
            get { return CreatedDirectory(SiteMasterData.ProgramDataDirectory + Path.DirectorySeparatorChar + "Monitoring"); }
        }

        public static object ExportFileDirectory
        {
            get { return CreatedDirectory(SiteMasterData.RootDirectory + Path.DirectorySeparatorChar + "Export"); }
        }

        public static object ExportTempXMLFileDirectory
        {
            // Reading this creates both the Export folder and its Temp subfolder.
            get { return CreatedDirectory(ExportFileDirectory.ToString() + Path.DirectorySeparatorChar + "Temp"); }
        }

        private static string CreatedDirectory(string path)
        {
            Directory.CreateDirectory(path);
            return path;
        }

        public static string CSV_Header_Label
        {
            get { return "SITE NAME,GRID ID,SITE TEAM,EVENT,PERIOD,OPERATOR NAME,INSTRUMENT ID,INTEGRATED PPM"; }
        }

        public static string CSV_SummarySheet_Header_Label
        {
            get { return "SITE NAME,EVENT,PERIOD,OPERATOR NAME,INSTRUMENT ID,INSTANTANEOUS EXCEEDANCE PPM,INTEGRATED EXCEEDANCE PPM,VERIFICATION FILE,BACKGROUND FILE"; }
        }

        [XmlIgnore]
        public string CSV_Header_Data
        {
            get
            {
                SiteEventHeader h = m_SiteEventHeader;
                // The columns follow CSV_Header_Label's order, and a missing grid or team gives an
                // empty field. IntegratedPPM keeps one decimal, so a mean of 5 is written as
                // "5.0".
                return String.Join(",", new string[] {
                    h.Site.Name, h.SiteGrid == null ? "" : h.SiteGrid.ID, h.SiteTeam == null ? "" : h.SiteTeam.Name, h.Event,
                    h.PeriodObject.PeriodDisplayStringLong, OperatorName, UserSettingsService.Settings.SensorBTAddress,
                    IntegratedPPM.ToString("#0.0") });
            }
        }

        [XmlIgnore]
        public string CSV_SummarySheet_Header_Data
        {
            get
            {
                SiteEventHeader h = m_SiteEventHeader;
                // The columns follow CSV_SummarySheet_Header_Label's order, and missing
                // verification or background file names give empty fields. The instrument column
                // is the sensor's Bluetooth address from the user settings.
                return String.Join(",", new string[] {
                    h.Site.Name, h.Event, h.PeriodObject.PeriodDisplayStringLong, OperatorName,
                    UserSettingsService.Settings.SensorBTAddress, h.Site.Instantaneous_ExceedanceLevel_PPM.ToString(),
                    h.Site.Integrated_ExceedanceLevel_PPM.ToString(), h.CalibrationFileName ?? "", h.BackgroundFileName ?? "" });
            }
        }

        private static string OperatorName
        {
            // Trim drops the joining space when one part is empty, so an empty first name gives
            // the last name alone.
            get { return (FIDService.OperatorNameFirst + " " + FIDService.OperatorNameLast).Trim(); }
        }

        /// <summary>Adds to the last integrated measurement's comment; with none yet there is nothing to add to.</summary>
        public void AddCommentToLastIntegratedMeasurement(string comment)
        {
            int count = m_SiteEventHeader.IntegratedMeasurements.Count;
            if (count > 0)
            {
                Measurement last = m_SiteEventHeader.IntegratedMeasurements[count - 1];
                // Comment must not be null here, since its Length is read. An empty comment takes
                // the new text directly, with no leading space.
                last.Comment = last.Comment.Length == 0 ? comment : last.Comment + " " + comment;
            }
        }

        public void AddIntegratedMeasurement(Measurement measurement)
        {
            // The ID is set before the measurement joins the list. For example, with IDs up to 3
            // across both lists this one gets "4".
            measurement.ID = NextMeasurementID();
            m_SiteEventHeader.IntegratedMeasurements.Add(measurement);
            // Only an Init scan keeps InitialIntegratedPPM current. It is recomputed after each
            // add, so it always includes this measurement.
            if (m_SiteEventHeader.Event == "Init")
            {
                m_SiteEventHeader.InitialIntegratedPPM = IntegratedPPM;
            }
        }

        public void AddInstantMeasurement(Measurement measurement)
        {
            measurement.ID = NextMeasurementID();
            m_SiteEventHeader.InstantMeasurements.Add(measurement);

            string eventCode = m_SiteEventHeader.Event;
            // Every exceeding reading of an Init or PC scan starts its own point, whose ID is the
            // reading's ID. Readings that don't exceed are only listed, and the return skips
            // follow-up matching.
            if (eventCode == "Init" || eventCode == "PC")
            {
                if (measurement.IsExceedance)
                {
                    ExceedancePoint point = new ExceedancePoint();
                    point.ID = measurement.ID;
                    point[eventCode] = measurement;
                    m_SiteEventHeader.ExceedancePoints.Add(point);
                }
                return;
            }

            // A follow-up reading is attached whether it exceeds or not. Each candidate point's
            // distance is measured from its Initial, or from its PointCheck when it has no
            // Initial.
            ExceedancePoint nearest = null;
            double nearestDistance = double.MaxValue;
            foreach (ExceedancePoint point in m_SiteEventHeader.ExceedancePoints)
            {
                Measurement first = point.Initial ?? point.PointCheck;
                // Points already filled for this event, or with neither first measurement, are
                // skipped. For example, with A at 10 m and B at 3 m, where B already has a 1-10D
                // reading, a 1-10D reading goes to A.
                if (point[eventCode] != null || first == null)
                {
                    continue;
                }
                double distance = PositionService.CalcDistance(first.Lat, first.Lon, measurement.Lat, measurement.Lon);
                // The comparison is strict, so on a tie the earlier point in the list wins.
                if (distance < nearestDistance)
                {
                    nearest = point;
                    nearestDistance = distance;
                }
            }
            // When every point is filled, the reading stays only in InstantMeasurements. For an
            // event code the indexer doesn't know, the getter returns null and the setter ignores
            // the value, so no point changes.
            if (nearest != null)
            {
                nearest[eventCode] = measurement;
            }
        }

        /// <summary>Adds under the list's lock, as the map draws the path from it. The first
        /// breadcrumb, and the first after a stop, is a start point.</summary>
        public void AddPositionBreadcrumb(PositionBreadcrumb breadcrumb)
        {
            lock (m_SiteEventHeader.PositionBreadcrumbs)
            {
                int count = m_SiteEventHeader.PositionBreadcrumbs.Count;
                // The first breadcrumb after one marked IsStopPoint begins a new segment of the
                // path.
                breadcrumb.IsStartPoint = count == 0 || m_SiteEventHeader.PositionBreadcrumbs[count - 1].IsStopPoint;
                m_SiteEventHeader.PositionBreadcrumbs.Add(breadcrumb);
            }
        }

        public void ClearForFollowUp()
        {
            IsRunning = false;
            if (m_SiteEventHeader != null)
            {
                // The header may still be null for a scan that was never given one.
                m_SiteEventHeader.ClearForFollowUp();
            }
        }

        /// <summary>Saves the running scan to its master file.</summary>
        public void AutoSaveToXML()
        {
            ToXML();
        }

        /// <summary>Writes the scan to MasterFileDirectory/&lt;MasterFileName&gt;.exml.</summary>
        public void ToXML()
        {
            // The path is built outside the lock. Passing false to StreamWriter overwrites the
            // whole file.
            string path = MasterFileDirectory + Path.DirectorySeparatorChar.ToString() + m_SiteEventHeader.MasterFileName + ".exml";
            lock (m_saveLock)
            {
                // Holding the breadcrumb list's lock during serialization keeps
                // AddPositionBreadcrumb from changing the list while the serializer enumerates it.
                lock (m_SiteEventHeader.PositionBreadcrumbs)
                {
                    using (StreamWriter writer = new StreamWriter(path, false, Encoding.UTF8))
                    {
                        // Members marked XmlIgnore, such as IsRunning and the CSV and PPM
                        // properties, are not written.
                        new XmlSerializer(typeof(IntegratedScan)).Serialize(writer, this);
                    }
                }
            }
        }

        /// <summary>The scan of a master file; null when it can't be read.</summary>
        public static IntegratedScan FromXML(string path)
        {
            // Any failure, such as a missing file or bad XML, is logged with 'E' and gives null,
            // which callers must check for.
            try
            {
                using (StreamReader reader = new StreamReader(path))
                {
                    return (IntegratedScan)new XmlSerializer(typeof(IntegratedScan)).Deserialize(reader);
                }
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', "Could not read the scan " + path + ": " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Writes the scan to ExportFileDirectory/MONITOR_&lt;master name without MASTER_&gt;.csv: its
        /// header, then its integrated and instantaneous measurements and its path, each section
        /// under its labels when includeLabels is set.
        /// </summary>
        public void ExportToCSV(bool includeLabels)
        {
            SiteEventHeader h = m_SiteEventHeader;
            // Substring drops the first seven characters whatever they are: "MASTER_Site1_Init"
            // gives MONITOR_Site1_Init.csv. A name shorter than seven characters makes Substring
            // throw ArgumentOutOfRangeException.
            string path = ExportFileDirectory + Path.DirectorySeparatorChar.ToString() + "MONITOR_" + h.MasterFileName.Substring("MASTER_".Length) + ".csv";
            StringBuilder csv = new StringBuilder();
            if (includeLabels)
                csv.AppendLine(CSV_Header_Label);
            csv.AppendLine(CSV_Header_Data);

            // Blank lines separate the sections whether or not labels are written.
            csv.AppendLine();
            if (includeLabels)
                csv.AppendLine("MONITORING TYPE," + Measurement.CSV_IntegratedLabel);
            foreach (Measurement m in h.IntegratedMeasurements)
                csv.AppendLine("INTEGRATED READING," + m.CSV_IntegratedData);

            csv.AppendLine();
            if (includeLabels)
                csv.AppendLine("MONITORING TYPE," + Measurement.CSV_Label);
            foreach (Measurement m in h.InstantMeasurements)
                csv.AppendLine("INSTANTANEOUS READING," + m.CSV_Data);

            csv.AppendLine();
            if (includeLabels)
                csv.AppendLine("MONITORING TYPE," + PositionBreadcrumb.CSV_Label);
            // The same lock that ToXML and AddPositionBreadcrumb use.
            lock (h.PositionBreadcrumbs)
            {
                foreach (PositionBreadcrumb pb in h.PositionBreadcrumbs)
                    csv.AppendLine("POSITION," + pb.CSV_Data);
            }
            // Any earlier export of the same scan is overwritten.
            File.WriteAllText(path, csv.ToString());
        }

        /// <summary>One more than the highest measurement number of the scan.</summary>
        private string NextMeasurementID()
        {
            // Both lists are scanned, so instant and integrated measurements never share a number.
            // With no measurements yet the first ID is "1".
            int highest = 0;
            foreach (Measurement m in m_SiteEventHeader.InstantMeasurements)
                highest = Math.Max(highest, NumberOf(m));
            foreach (Measurement m in m_SiteEventHeader.IntegratedMeasurements)
                highest = Math.Max(highest, NumberOf(m));
            return (highest + 1).ToString();
        }

        private static int NumberOf(Measurement m)
        {
            int id;
            // A null or non-integer ID counts as 0. For example, IDs "2", "7" and "x" give a
            // highest number of 7, so the next ID is "8".
            return int.TryParse(m.ID, out id) ? id : 0;
        }
    }
}
