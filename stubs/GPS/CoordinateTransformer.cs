// Stand-in for the PFT coordinate transformer (PFTCoordinateTransformer) and unit converters
// (PFTConverters). The settings it loads are a zone written by the CSDLib stand-in,
// "system;zone key;zone name;datum"; a key UTM<zone><N|S> projects WGS84 to that UTM zone in metres.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace PFTCoordinateTransformer
{
    public enum CoordinateTransformerErrorCode { cteSuccess, cteInvalidSettings }

    public enum LengthUnits { Meters }

    public class CoordinateTransformer
    {
        private string m_system, m_zone, m_datum;
        private int m_utmZone;
        private bool m_south;

        public CoordinateTransformerErrorCode LoadTransformerSettings(string settings)
        {
            CSDLib.IZoneRecord record = CSDLib.ZoneRecord.Parse(settings ?? "", new Dictionary<string, CSDLib.ZoneGroupRecord>());
            string key = record == null ? "" : record.Key.ToUpperInvariant();
            int zone;
            // Only keys of the form UTM<zone><N|S> are accepted, so any other coordinate system or
            // zone gives cteInvalidSettings here, and the projection ignores the datum name, where
            // the toolkit's transformer supports other systems and datums.
            if (!key.StartsWith("UTM") || key.Length < 5 || !int.TryParse(key.Substring(3, key.Length - 4), NumberStyles.None, CultureInfo.InvariantCulture, out zone)
                || zone < 1 || zone > 60 || (key[key.Length - 1] != 'N' && key[key.Length - 1] != 'S'))
            {
                return CoordinateTransformerErrorCode.cteInvalidSettings;
            }
            m_system = record.Group.Name;
            m_zone = record.Name;
            m_datum = record.DatumName;
            m_utmZone = zone;
            m_south = key[key.Length - 1] == 'S';
            return CoordinateTransformerErrorCode.cteSuccess;
        }

        public void GetZoneName(out string name) { name = m_zone; }
        public void GetDatumName(out string name) { name = m_datum; }
        public void GetSystemName(out string name) { name = m_system; }

        /// <summary>
        /// The units are always metres here, whatever the zone, where the toolkit reports the
        /// zone's own units.
        /// </summary>
        public void GetCoordinateUnits(out LengthUnits units, out string unitsName)
        {
            units = LengthUnits.Meters;
            unitsName = "Meters";
        }

        /// <summary>Transverse Mercator on the WGS84 ellipsoid (UTM scale 0.9996, false easting
        /// 500000 m, false northing 10000000 m in the south); the height is handed through.</summary>
        public void TransformFromWGS84(double latitude, double longitude, double height, ref double easting, ref double northing, ref double outHeight)
        {
            const double a = 6378137.0, f = 1 / 298.257223563, k0 = 0.9996;
            double e2 = f * (2 - f), ep2 = e2 / (1 - e2);
            double lat = latitude * Math.PI / 180, lon0 = (m_utmZone * 6 - 183) * Math.PI / 180;
            double n = a / Math.Sqrt(1 - e2 * Math.Sin(lat) * Math.Sin(lat));
            double t = Math.Tan(lat) * Math.Tan(lat), c = ep2 * Math.Cos(lat) * Math.Cos(lat);
            double A = Math.Cos(lat) * (longitude * Math.PI / 180 - lon0);
            double m = a * ((1 - e2 / 4 - 3 * e2 * e2 / 64 - 5 * e2 * e2 * e2 / 256) * lat
                - (3 * e2 / 8 + 3 * e2 * e2 / 32 + 45 * e2 * e2 * e2 / 1024) * Math.Sin(2 * lat)
                + (15 * e2 * e2 / 256 + 45 * e2 * e2 * e2 / 1024) * Math.Sin(4 * lat)
                - (35 * e2 * e2 * e2 / 3072) * Math.Sin(6 * lat));
            easting = 500000 + k0 * n * (A + (1 - t + c) * Math.Pow(A, 3) / 6 + (5 - 18 * t + t * t + 72 * c - 58 * ep2) * Math.Pow(A, 5) / 120);
            northing = k0 * (m + n * Math.Tan(lat) * (A * A / 2 + (5 - t + 9 * c + 4 * c * c) * Math.Pow(A, 4) / 24
                + (61 - 58 * t + t * t + 600 * c - 330 * ep2) * Math.Pow(A, 6) / 720));
            if (m_south) { northing += 10000000; }
            outHeight = height;
        }
    }

    public class CoordinateTransformerClass : CoordinateTransformer { }
}

namespace PFTConverters
{
    public class AngleUnitsConverter { }
    public class LengthUnitsConverter { }
    public class SpeedUnitsConverter { }
}
