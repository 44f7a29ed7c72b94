using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SiteFID_Monitor
{
    /// <summary>
    /// What a scan is of and what it holds: the site, grid, team, period and event (Init, 1-10D,
    /// 2-10D, MONTH, MONTH10D or PC), the measurements, breadcrumbs and exceedance points, the
    /// integrated PPM of each event, and the calibration and background files it refers to.
    /// </summary>
    public class SiteEventHeader
    {
        private Site m_site;
        private SiteGrid m_SiteGrid;
        private SiteTeam m_SiteTeam = new SiteTeam();
        private string m_event = "Init";
        private PeriodObject m_PeriodObject = new PeriodObject();

        private List<ExceedancePoint> m_ExceedancePoints = new List<ExceedancePoint>();
        private List<PositionBreadcrumb> m_PositionBreadcrumbs = new List<PositionBreadcrumb>();
        private List<Measurement> m_InstantMeasurements = new List<Measurement>();
        private List<Measurement> m_IntegratedMeasurements = new List<Measurement>();
        private List<ExternalFileReference> m_ExternalFileReferences = new List<ExternalFileReference>();

        public SiteEventHeader()
        {
            SelectedMasterDataFileToExport = "";
            SelectedMasterDataFileExportFormat = "KML";
        }

        /// <summary>A new site brings its first grid and that grid's team.</summary>
        public Site Site
        {
            get { return m_site; }
            set
            {
                if (!object.ReferenceEquals(m_site, value))
                {
                    m_site = value;
                    if (m_site != null && m_site.SiteGrids.Count > 0)
                    {
                        m_SiteGrid = m_site.SiteGrids[0];
                        m_SiteTeam = m_SiteGrid.SiteTeam;
                    }
                    else
                    {
                        m_SiteGrid = null;
                    }
                }
            }
        }

        /// <summary>A picked grid brings its team.</summary>
        public SiteGrid SiteGrid
        {
            get { return m_SiteGrid; }
            set
            {
                m_SiteGrid = value;
                if (value != null)
                {
                    m_SiteTeam = value.SiteTeam;
                }
            }
        }

        public SiteTeam SiteTeam
        {
            get { return m_SiteTeam; }
            set { m_SiteTeam = value; }
        }

        public string Event
        {
            get { return m_event; }
            set { m_event = value; }
        }

        public PeriodObject PeriodObject
        {
            get { return m_PeriodObject; }
            set { m_PeriodObject = value; }
        }

        /// <summary>
        /// The period's number in its year (the month, or the quarter 1-4) and its year, for
        /// picking another period: a change rebuilds the period with its type.
        /// </summary>
        [XmlIgnore]
        public long PeriodNumber
        {
            get { return m_PeriodObject.PeriodValue; }
            set { m_PeriodObject = new PeriodObject(m_PeriodObject.PeriodTypeString, value, m_PeriodObject.PeriodDate.Year); }
        }

        [XmlIgnore]
        public int PeriodYear
        {
            get { return m_PeriodObject.PeriodDate.Year; }
            set { m_PeriodObject = new PeriodObject(m_PeriodObject.PeriodTypeString, m_PeriodObject.PeriodValue, value); }
        }

        public string SelectedMasterDataFileToExport { get; set; }
        public string SelectedMasterDataFileExportFormat { get; set; }
        public string BackgroundFileName { get; set; }
        public string CalibrationFileName { get; set; }
        public string LocalCoordinateSystem { get; set; }
        public string LocalCoordinateZone { get; set; }
        public string LocalCoordinateDatum { get; set; }

        public double InitialIntegratedPPM { get; set; }
        public double TenDay1_initialIntegratedPPM { get; set; }
        public double TenDay2_initialIntegratedPPM { get; set; }
        public double ThirtyDay_initialIntegratedPPM { get; set; }
        public double Month10_initialIntegratedPPM { get; set; }

        public List<ExceedancePoint> ExceedancePoints
        {
            get { return m_ExceedancePoints; }
            set { m_ExceedancePoints = value; }
        }

        public List<PositionBreadcrumb> PositionBreadcrumbs
        {
            get { return m_PositionBreadcrumbs; }
            set { m_PositionBreadcrumbs = value; }
        }

        public List<Measurement> InstantMeasurements
        {
            get { return m_InstantMeasurements; }
            set { m_InstantMeasurements = value; }
        }

        public List<Measurement> IntegratedMeasurements
        {
            get { return m_IntegratedMeasurements; }
            set { m_IntegratedMeasurements = value; }
        }

        public List<ExternalFileReference> ExternalFileReferences
        {
            get { return m_ExternalFileReferences; }
            set { m_ExternalFileReferences = value; }
        }

        /// <summary>
        /// The period in file names, in the same words in every language: year, period type and
        /// period (the day of the year for a daily period), e.g. "2026_Quarterly_4".
        /// </summary>
        [XmlIgnore]
        public string PeriodTypePeriodString
        {
            get
            {
                PeriodObject p = m_PeriodObject;
                long period = p.PeriodType == PeriodObject.PeriodObjectType.Daily ? p.PeriodDate.DayOfYear : p.PeriodValue;
                return p.PeriodDate.Year + "_" + p.PeriodType + "_" + period;
            }
        }

        /// <summary>
        /// MASTER_SITENAME_GRID_1_period_event for an integrated site, MASTER_SITENAME_period_event
        /// otherwise, as export looks the masters up.
        /// </summary>
        [XmlIgnore]
        public string MasterFileName
        {
            get { return MasterFileNameOf(m_event); }
        }

        /// <summary>The master of the period's initial scan.</summary>
        [XmlIgnore]
        public string MasterInitialFileName
        {
            get { return MasterFileNameOf("Init"); }
        }

        private string MasterFileNameOf(string eventCode)
        {
            if (m_site == null)
            {
                return null;
            }
            string grid = UseIntegrated && m_SiteGrid != null ? "_GRID_" + m_SiteGrid.ID : "";
            return "MASTER_" + m_site.NameNoSpace + grid + "_" + PeriodTypePeriodString + "_" + eventCode;
        }

        /// <summary>The 10-day and monthly events follow an initial scan up.</summary>
        [XmlIgnore]
        public bool IsFollowUp
        {
            get
            {
                switch (m_event.ToLower())
                {
                    case "1-10d":
                    case "2-10d":
                    case "month":
                    case "month10d":
                        return true;
                    default:
                        return false;
                }
            }
        }

        [XmlIgnore]
        public bool UseIntegrated
        {
            get { return m_site != null && m_site.UseIntegrated; }
        }

        /// <summary>Takes the scan data of a loaded master; a null master gives nothing.</summary>
        public void CopyScanRelatedInformation(SiteEventHeader source)
        {
            if (source == null)
            {
                return;
            }
            m_ExceedancePoints = new List<ExceedancePoint>(source.ExceedancePoints);
            m_PositionBreadcrumbs = new List<PositionBreadcrumb>(source.PositionBreadcrumbs);
            m_InstantMeasurements = new List<Measurement>(source.InstantMeasurements);
            m_IntegratedMeasurements = new List<Measurement>(source.IntegratedMeasurements);
            m_ExternalFileReferences = new List<ExternalFileReference>(source.ExternalFileReferences);
            LocalCoordinateSystem = source.LocalCoordinateSystem;
            LocalCoordinateZone = source.LocalCoordinateZone;
            LocalCoordinateDatum = source.LocalCoordinateDatum;
            CopyInitialIntegratedPPMValues(source);
        }

        public void CopyInitialIntegratedPPMValues(SiteEventHeader source)
        {
            InitialIntegratedPPM = source.InitialIntegratedPPM;
            TenDay1_initialIntegratedPPM = source.TenDay1_initialIntegratedPPM;
            TenDay2_initialIntegratedPPM = source.TenDay2_initialIntegratedPPM;
            ThirtyDay_initialIntegratedPPM = source.ThirtyDay_initialIntegratedPPM;
            Month10_initialIntegratedPPM = source.Month10_initialIntegratedPPM;
        }

        /// <summary>A follow-up starts with no measurements or path; the exceedance points stay.</summary>
        public void ClearForFollowUp()
        {
            m_InstantMeasurements = new List<Measurement>();
            m_IntegratedMeasurements = new List<Measurement>();
            m_PositionBreadcrumbs = new List<PositionBreadcrumb>();
        }

        public void ClearForMemRelease()
        {
            m_ExceedancePoints.Clear();
            m_PositionBreadcrumbs.Clear();
            m_InstantMeasurements.Clear();
            m_IntegratedMeasurements.Clear();
        }

        /// <summary>Records the calibration and background files the scan is taken with.</summary>
        public void SetupExternalReferenceFiles()
        {
            m_ExternalFileReferences = new List<ExternalFileReference>();
            if (!string.IsNullOrEmpty(CalibrationFileName))
            {
                m_ExternalFileReferences.Add(new ExternalFileReference(CalibrationFileName, "VERIFICATION"));
            }
            if (!string.IsNullOrEmpty(BackgroundFileName))
            {
                m_ExternalFileReferences.Add(new ExternalFileReference(BackgroundFileName, "BACKGROUND"));
            }
        }
    }
}
