using System.Xml.Serialization;

namespace SiteFID_Monitor
{
    /// <summary>
    /// A place where the initial scan (or a point check) exceeded, with the follow-up measurement
    /// of each event taken there: Init gives Initial, 1-10D TenDay1, 2-10D TenDay2, MONTH
    /// ThirtyDay, MONTH10D MonthPlus10 and PC PointCheck. The ID is the first measurement's.
    /// </summary>
    public class ExceedancePoint
    {
        public string ID { get; set; }
        public Measurement Initial { get; set; }
        public Measurement TenDay1 { get; set; }
        public Measurement TenDay2 { get; set; }
        public Measurement ThirtyDay { get; set; }
        public Measurement MonthPlus10 { get; set; }
        public Measurement PointCheck { get; set; }

        /// <summary>The newest of the point's measurements.</summary>
        [XmlIgnore]
        public Measurement MostRecentMeasurement
        {
            get
            {
                Measurement newest = null;
                foreach (Measurement m in new Measurement[] { Initial, TenDay1, TenDay2, ThirtyDay, MonthPlus10, PointCheck })
                {
                    if (m != null && (newest == null || m.TimeStamp >= newest.TimeStamp))
                    {
                        newest = m;
                    }
                }
                return newest;
            }
        }

        /// <summary>The measurement slot an event fills; null for an event code it doesn't know.</summary>
        internal Measurement this[string eventCode]
        {
            get
            {
                switch (eventCode)
                {
                    case "Init": return Initial;
                    case "1-10D": return TenDay1;
                    case "2-10D": return TenDay2;
                    case "MONTH": return ThirtyDay;
                    case "MONTH10D": return MonthPlus10;
                    case "PC": return PointCheck;
                    default: return null;
                }
            }
            set
            {
                switch (eventCode)
                {
                    case "Init": Initial = value; break;
                    case "1-10D": TenDay1 = value; break;
                    case "2-10D": TenDay2 = value; break;
                    case "MONTH": ThirtyDay = value; break;
                    case "MONTH10D": MonthPlus10 = value; break;
                    case "PC": PointCheck = value; break;
                }
            }
        }
    }
}
