/*
 * Keeps one process-wide coordinate transformer and the coordinate system loaded into it, all in
 * static fields, so every instance and caller shares the same state. Setting CurrentSite picks the
 * first .dat file in the site's map folder. A file named LATLON switches to a WGS-84 demo mode;
 * any other file's text is loaded into the transformer, and a successful load caches the zone,
 * datum, system name and units for the getters. LoadCoordinateTransformerSettingsFromFile and
 * UpdateCurrentCoordinateSystem load settings from a given file or raw text through the same
 * cache. TransformFromWGS84 then turns latitude/longitude into easting/northing, or returns zeros
 * when no coordinate system is loaded.
 */
using System;
using System.Text;
using System.Windows.Forms;

using Brimeto.BELLENO.Mobile;
using PFTCoordinateTransformer;

using System.Linq;
using System.IO;

namespace SiteFID_Monitor
{
    /// <summary>
    /// FastMapService
    /// </summary>
    public class FastMapService : Norlanor.INorlanorPlugIn, IDisposable
    {
        /// <summary>
        /// Created once by the first constructor call or by
        /// LoadCoordinateTransformerSettingsFromFile, and shared by all instances.
        /// UpdateCurrentCoordinateSystem and TransformFromWGS84 call it without a null check, so
        /// one of those two must have run before them.
        /// </summary>
        private static CoordinateTransformer s_transformer;
        /// <summary>
        /// True after a successful settings load or when demo mode is chosen; while false,
        /// TransformFromWGS84 returns 0,0 for every input.
        /// </summary>
        private static bool s_HasCoordinateSystem = false;
        /// <summary>
        /// Set only when the site's first .dat file is named LATLON; TransformFromWGS84 then scales
        /// degrees instead of calling the transformer.
        /// </summary>
        private static bool s_UseWGS84DemoMode = false;
        private static Site s_currentSite;
        private static MapView s_mapView;

        /// <summary>
        /// Text of the settings last handed to the transformer; a load is skipped when new text
        /// equals it, so selecting the same site again does not reload the same file.
        /// </summary>
        private static string s_currentTransformerSettings = String.Empty;
        /// <summary>
        /// These cached attributes, down to s_currentLengthUnitsUnits, are filled only on a
        /// successful load and keep their previous values when a later load fails or is skipped.
        /// </summary>
        private static string s_currentCoordinateSystem = String.Empty;
        private static string s_currentCoordinateZone = String.Empty;
        private static string s_currentCoordinateDatum = String.Empty;
        private static string s_currentCoordinateUnits = String.Empty;
        private static LengthUnits s_currentLengthUnitsUnits = default(LengthUnits);
        /// <summary>
        /// Path of the .dat file chosen by the last site load; it is set even when that file is
        /// LATLON or fails to load.
        /// </summary>
        private static string s_currentLoadedMapFileName = String.Empty;
        #region constructor

        /// <summary>
        /// FastMapService constructor
        /// </summary>
        public FastMapService()
        {
            try
            {
                // Because the transformer is static, only the first FastMapService creates it; a
                // creation failure is shown to the user and leaves s_transformer null.
                if (s_transformer == null)
                    s_transformer = new CoordinateTransformerClass();
            }
            catch (Exception sender)
            {
                MessageBox.Show(sender.Message);
            }
        }
        #endregion


        #region Site Properties
        /// <summary>
        /// CurrentSite
        /// </summary>
        public static Site CurrentSite
        {
            get { return s_currentSite; }
            set
            {
                s_currentSite = value;
                // Assigning a site immediately reloads the coordinate system from that site's map
                // folder; assigning null clears both HasCoordinateSystem and demo mode.
                LoadCoordinateTransformerSettings();
            }
        }
        #endregion

        #region CoordinateTransformer
        /// <summary>
        /// HasCoordinateSystem
        /// </summary>
        public static bool HasCoordinateSystem
        {
            get { return s_HasCoordinateSystem; }
        }

        public static bool UseWGS84DemoMode
        {
            get { return s_UseWGS84DemoMode; }
        }

        public static void TransformFromWGS84(double Lat, double Lon, ref double Easting, ref double Northing)
        {
            // Without a loaded coordinate system the outputs are forced to 0,0 rather than left as
            // passed in.
            if (s_HasCoordinateSystem)
            {
                double Height = 0;

                if (s_UseWGS84DemoMode)
                {
                    // Demo mode skips projection and multiplies degrees by 1,000,000, e.g. Lat
                    // 45.5, Lon -73.25 gives Northing 45,500,000 and Easting -73,250,000.
                    Easting = Lon * 1000000; //we need scale this up for the legacy PRISM scale factor to make sense
                    Northing = Lat * 1000000;
                    return;
                }

                //we only want to convert valid coordinates -- 0,0 are rejected
                if (Lat == 0 && Lon == 0)
                {
                    // Only the exact pair 0,0 is rejected; a point with a single zero coordinate
                    // is still transformed.
                    Easting = 0;
                    Northing = 0;
                    return;
                }

                // Height goes in as 0 and the returned height is discarded, so only the horizontal
                // position is produced.
                s_transformer.TransformFromWGS84(Lat, Lon, 0, ref Easting, ref Northing, ref Height);
            }
            else
            {
                Easting = 0;
                Northing = 0;
            }
        }
        #endregion

        #region MapView
        /// <summary>
        /// MapViewControl
        /// </summary>
        public static MapView MapViewControl
        {
            get { return s_mapView; }
            set
            {
                s_mapView = value;
            }
        }

        /// <summary>
        /// InitializeMapView
        /// </summary>
        private void InitializeMapView()
        {
            MapView mapview = s_mapView;
        }
        #endregion

        private static String ConvertToExpectedFormat(string TempSettings)
        {
            // Replaces each null character in the raw settings text with the two characters "_0"
            // before the text is compared and loaded.
            return TempSettings.Replace("\0", "_0");
        }

        public static void UpdateCurrentCoordinateSystem(string rawData)
        {
            // The text is converted first, so the cache comparison and the transformer both see
            // the converted form.
            string settings = ConvertToExpectedFormat(rawData);

            // Reload only when nothing is cached yet or the text changed; otherwise
            // HasCoordinateSystem and the cached attributes stay as they are.
            if (String.IsNullOrEmpty(s_currentTransformerSettings) || !settings.Equals(s_currentTransformerSettings))
            {
                s_currentTransformerSettings = settings;

                PFTCoordinateTransformer.CoordinateTransformerErrorCode errCode =
                    new PFTCoordinateTransformer.CoordinateTransformerErrorCode();
                // The cache is updated before the load result is known, so failing text is not
                // retried until different text arrives.
                errCode = s_transformer.LoadTransformerSettings(s_currentTransformerSettings);

                if (errCode == CoordinateTransformerErrorCode.cteSuccess)
                {
                    s_HasCoordinateSystem = true;

                    String zonename = String.Empty;
                    s_transformer.GetZoneName(out zonename);
                    s_currentCoordinateZone = zonename;

                    String datum = String.Empty;
                    s_transformer.GetDatumName(out datum);
                    s_currentCoordinateDatum = datum;

                    String systemname = String.Empty;
                    s_transformer.GetSystemName(out systemname);
                    s_currentCoordinateSystem = systemname;

                    s_transformer.GetCoordinateUnits(out s_currentLengthUnitsUnits, out s_currentCoordinateUnits);
                }
                else
                {
                    // A failed load only clears HasCoordinateSystem; zone, datum, system and unit
                    // fields keep the last successful values, and demo mode is left unchanged
                    // here.
                    s_HasCoordinateSystem = false;
                }
            }
        }

        //This function duplicates some of the logic in the LoadCoordinateTransformerSettings()
        //It populates the s_current... public globals needed to support the return of the 
        //GetCoordinateSystemAttributes -- this could be used in editing a file
        public static void LoadCoordinateTransformerSettingsFromFile(
            CoordinateSystem coordinateSystem)
        {
            // A null coordinate system, an empty file name or a nonexistent file each returns
            // without changing any state.
            if (coordinateSystem == null)
                return;

            string file = coordinateSystem.CoordinateDatFile.FileName;
            if (String.IsNullOrEmpty(file))
                return;

            if (!File.Exists(file))
                return;

            // Creates the shared transformer if no constructor has run yet, so this method works
            // on its own.
            if (s_transformer == null)
                s_transformer = new CoordinateTransformerClass();


            String settings = null;
            StreamReader rdr = null;

            // Reads the whole file as text in the system default encoding; the text then goes
            // through the same convert-and-cache path as raw data.
            rdr = new StreamReader(file, System.Text.Encoding.Default);
            settings = rdr.ReadToEnd();
            rdr.Close();
            rdr.Dispose();


            UpdateCurrentCoordinateSystem(settings);
            // Runs after the settings load; CoordinateUnits is then copied from the cache, which
            // still holds the previous units if this load failed.
            coordinateSystem.ExtractCoordinateSystemRecords();
            coordinateSystem.CoordinateUnits = s_currentCoordinateUnits;
        }



        public static String CurrentLoadedMapFileName
        {
            get
            {
                return s_currentLoadedMapFileName;
            }
            set
            {
                s_currentLoadedMapFileName = value;
            }
        }

        /// <summary>
        /// LoadCoordinateTransformerSettings
        /// </summary>
        private static void LoadCoordinateTransformerSettings()
        {
            // A null site or missing map folder turns off both the coordinate system and demo
            // mode.
            if ((s_currentSite != null) && Directory.Exists(s_currentSite.MapDirectory))
            {
                string[] loadedFilePaths = null;

                // Only the first path GetFiles returns is used, and GetFiles does not promise an
                // order, so with several .dat files which one is used is not fixed.
                loadedFilePaths = Directory.GetFiles(s_currentSite.MapDirectory, "*.dat");

                if (loadedFilePaths.Count() > 0)
                {
                    // Demo mode is cleared first so that switching from a LATLON site to an
                    // ordinary one leaves it off.
                    s_UseWGS84DemoMode = false;

                    CurrentLoadedMapFileName = loadedFilePaths[0];

                    // A .dat file named LATLON, in any letter case, enables demo mode without
                    // reading its contents or touching the settings cache.
                    if (Path.GetFileNameWithoutExtension(loadedFilePaths[0]).
                        Equals("LATLON", StringComparison.OrdinalIgnoreCase))
                    {
                        s_UseWGS84DemoMode = true;
                        s_HasCoordinateSystem = true; //we need to do this to use this WGS-84 mode
                        return;
                    }

                    String settings = null;
                    StreamReader rdr = null;

                    rdr = new StreamReader(loadedFilePaths[0], System.Text.Encoding.Default);
                    settings = rdr.ReadToEnd();
                    rdr.Close();
                    rdr.Dispose();


                    // Unchanged text skips the load, so HasCoordinateSystem keeps its earlier
                    // value; with a null transformer nothing is loaded and the cache is not
                    // updated.
                    if (String.IsNullOrEmpty(s_currentTransformerSettings) || !settings.Equals(s_currentTransformerSettings))
                    {
                        if (s_transformer != null)
                        {
                            s_currentTransformerSettings = settings;

                            PFTCoordinateTransformer.CoordinateTransformerErrorCode errCode =
                                new PFTCoordinateTransformer.CoordinateTransformerErrorCode();
                            errCode = s_transformer.LoadTransformerSettings(s_currentTransformerSettings);

                            if (errCode == CoordinateTransformerErrorCode.cteSuccess)
                            {
                                s_HasCoordinateSystem = true;

                                String zonename = String.Empty;
                                s_transformer.GetZoneName(out zonename);
                                s_currentCoordinateZone = zonename;

                                String datum = String.Empty;
                                s_transformer.GetDatumName(out datum);
                                s_currentCoordinateDatum = datum;

                                String systemname = String.Empty;
                                s_transformer.GetSystemName(out systemname);
                                s_currentCoordinateSystem = systemname;

                                s_transformer.GetCoordinateUnits(out s_currentLengthUnitsUnits, out s_currentCoordinateUnits);
                            }
                            else
                            {
                                s_HasCoordinateSystem = false;
                            }
                        }
                    }
                }
                else
                {
                    //this site has no coordinate system defined
                    s_UseWGS84DemoMode = false;
                    s_HasCoordinateSystem = false;
                }
            }
            else
            {
                s_UseWGS84DemoMode = false;
                s_HasCoordinateSystem = false;
            }
        }

        /// <summary>
        /// These getters return the values cached by the last successful load, or String.Empty
        /// before any load succeeds.
        /// </summary>
        public static string GetCoordinateSystem()
        {
            return s_currentCoordinateSystem;
        }

        public static string GetCoordinateZone()
        {
            return s_currentCoordinateZone;
        }

        public static string GetCoordinateDatum()
        {
            return s_currentCoordinateDatum;
        }

        public static string GetCoordinateSystemUnits()
        {
            return s_currentCoordinateUnits;
        }

        public static LengthUnits GetCoordinateSystemLengthUnits()
        {
            // Returns default(LengthUnits) until a load succeeds.
            return s_currentLengthUnitsUnits;
        }

        #region INorlanorPlugIn Members

        /// <summary>
        /// ConfigurePlugIn, StartPlugIn and StopPlugIn all report success; the coordinate state
        /// comes from CurrentSite and the static loaders.
        /// </summary>
        public bool ConfigurePlugIn()
        {
            InitializeMapView();
            return true;
        }

        public string PlugInKey
        {
            get;
            set;
        }

        public bool StartPlugIn()
        {
            return true;
        }

        public bool StopPlugIn()
        {
            return true;
        }


        #endregion

        #region IDisposable Members

        /// <summary>
        /// Nothing is released here: the transformer and cached state are static and outlive any
        /// instance.
        /// </summary>
        public void Dispose()
        {

        }

        #endregion

    }
}
