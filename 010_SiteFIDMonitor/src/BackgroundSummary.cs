using System.IO;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The background measurement files (BACKGROUND*.csv): their column labels and their folder.
    /// </summary>
    public static class BackgroundSummary
    {
        /// <summary>26 columns, as the legacy upgrade rewrites old background files.</summary>
        public static string CSV_Label
        {
            get
            {
                return "MONITORING TYPE,SITE NAME,INSTRUMENT ID,TIMESTAMP,PPM,MIN PPM,MAX PPM,AVERAGE PPM,SAMPLES," +
                    "BACKGROUND OFFSET PPM,DURATION SECONDS,NORTHING,EASTING,LAT WGS84,LON WGS84,ELEVATION,PDOP,HDOP," +
                    "VDOP,SATELLITES,UTC,SITE TEAM,GRID ID,COMMENT,OPERATOR NAME,DESCRIPTION";
            }
        }

        public static string ExportFileDirectory
        {
            get
            {
                string dir = SiteMasterData.RootDirectory + Path.DirectorySeparatorChar + "Background";
                Directory.CreateDirectory(dir);
                return dir;
            }
        }
    }
}
