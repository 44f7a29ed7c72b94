using System;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The surveyed sample a measurement was taken from, as its readings were shown.
    /// </summary>
    public class Sample
    {
        /// <summary>Shown for a sample with no reading (PPM double.MinValue).</summary>
        public static string DefaultReadingAsNotAvailable = "N/A";

        public string SampleReading { get; set; }
        public string CurrentReading { get; set; }
        public DateTime TimeStamp { get; set; }
        public string Comment { get; set; }
        public double Background { get; set; }
    }
}
