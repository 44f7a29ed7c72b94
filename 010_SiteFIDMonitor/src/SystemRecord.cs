namespace SiteFID_Monitor
{
    /// <summary>
    /// A coordinate system (a zone group of the coordinate system database) as the lists show it.
    /// </summary>
    public class SystemRecord
    {
        public CSDLib.IZoneGroupRecord systemRecord;

        public SystemRecord(CSDLib.IZoneGroupRecord record)
        {
            systemRecord = record;
        }

        public string Name
        {
            get { return systemRecord == null ? string.Empty : systemRecord.Name; }
        }
    }
}
