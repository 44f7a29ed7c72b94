namespace SiteFID_Monitor
{
    /// <summary>
    /// A zone of a coordinate system as the lists show it, with its datum.
    /// </summary>
    public class ZoneRecord
    {
        public CSDLib.IZoneRecord zoneRecord;

        public ZoneRecord(CSDLib.IZoneRecord record)
        {
            zoneRecord = record;
        }

        public string Name
        {
            get { return zoneRecord == null ? string.Empty : zoneRecord.Name; }
        }

        public string DatumName
        {
            get { return zoneRecord == null ? null : zoneRecord.DatumName; }
        }
    }
}
