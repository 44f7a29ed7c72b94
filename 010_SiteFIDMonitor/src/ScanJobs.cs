using System;
using Norlanor;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Starts ("Start") or stops ("Stop") the integrated scan of FIDService.CurrentScan, which
    /// nothing else starts; a start also starts the breadcrumb tracking of its path unless it
    /// runs already (a scan that stopped itself keeps it), which StopPositionTrackingJob ends.
    /// </summary>
    public class IntegratedScanJob : HeadlessJob
    {
        public string Action { get; set; }

        public override void Start()
        {
            FIDService service = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            if (Action == "Start")
            {
                FIDService.IntegratedScanInitiated = true;
                service.StartIntegratedScan();
                service.TrackPositionBreadcrumbs = true;
            }
            else if (FIDService.CurrentScan.IsRunning)
            {
                service.StopIntegratedScan();
            }
            SetState("Done");
        }
    }

    /// <summary>
    /// An instantaneous measurement of the live reading where the operator stands, for
    /// SaveIntegratedInstantMeasurementJob: PPM, time, position with its DOPs and satellites, and
    /// the grid coordinates of the scan's site.
    /// </summary>
    public class NewInstantMeasurementJob : HeadlessJob
    {
        public Measurement InstantMeasurement { get; private set; }

        public override void Start()
        {
            FIDService service = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            Measurement m = new Measurement();
            m.PPM = service.CurrentReading.PPM;
            m.TimeStamp = DateTime.Now;
            m.Lat = PositionService.Lat;
            m.Lon = PositionService.Lon;
            m.Elevation = PositionService.Elevation;
            m.HDOP = PositionService.HDOP;
            m.VDOP = PositionService.VDOP;
            m.PDOP = PositionService.PDOP;
            m.SatellitesUsed = PositionService.SatsUsed;
            m.UTC = PositionService.UTC_String;
            double easting = 0, northing = 0;
            FastMapService.TransformFromWGS84(m.Lat, m.Lon, ref easting, ref northing);
            m.Easting = easting;
            m.Northing = northing;
            InstantMeasurement = m;
            SetState("Done");
        }
    }

    /// <summary>
    /// Writes the calibration's verification CSV (CalibrationSummary.ExportToCSV, which nothing
    /// else calls), with labels.
    /// </summary>
    public class SaveCalibrationJob : HeadlessJob
    {
        public CalibrationSummary CalibrationSummary { get; set; }

        public override void Start()
        {
            CalibrationSummary.ExportToCSV(true);
            SetState("Done");
        }
    }
}
