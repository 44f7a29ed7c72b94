/*
 * Streams a KML document to one file through static, shared state. InitializeKML or the
 * constructor opens the writer and writes the XML and kml headers and four icon styles.
 * BeginKMLFolder and EndKMLFolder bracket each group of points, and ImportMeasurement and
 * ImportBreadCrumb write one placemark per point while gathering valid coordinates into a path.
 * SaveKMLFileStream adds a camera view over the first valid point and closes the document. Because
 * the writer, path buffer and counters are static, a new initialization replaces them for every
 * caller, and BeginKMLFolder must run before any import so that the path buffer exists.
 */
using System;
using System.Text;
using System.IO;

namespace SiteFID_Monitor
{
    public class KML
    {
        //this file stream object is kept open for the entire session
        public static System.IO.StreamWriter fileStream;
        /// <summary>
        /// Space-separated "lon,lat,0" tuples for the current folder's valid points, reset by
        /// BeginKMLFolder and emitted as the path line by EndKMLFolder.
        /// </summary>
        public static System.Text.StringBuilder finalCoordsList;
        /// <summary>
        /// Number of tuples in finalCoordsList; the path is written only once this reaches two.
        /// </summary>
        public static int finalCoordsListCount = 0;
        /// <summary>
        /// Import counter shared by both import methods to pace forced garbage collections.
        /// </summary>
        public static int count = 0;
        //point flag is the default
        public static string icon = "flagIcon";
        /// <summary>
        /// ppmValue, icon and coords are static scratch values set by ImportMeasurement;
        /// ImportBreadCrumb uses its own local coords instead.
        /// </summary>
        public static string ppmValue = "";
        public static string coords = "";
        /// <summary>
        /// Set by the first import with real coordinates since initialization; it gates the LookAt
        /// written at save time and fixes the first latitude and longitude.
        /// </summary>
        public static bool containsValidCoords = false;
        public static string firstNonNullLatitude = "";
        public static string firstNonNullLongitude = "";
        /// <summary>
        /// Only the most recently begun folder name is kept, so EndKMLFolder checks against that
        /// name alone.
        /// </summary>
        public static string lastStartedKMLFolderName = "";
        private string fileName = "";

        /// <summary>
        /// Does the same work as InitializeKML and also records the file name on the instance; the
        /// writer and flags it sets are still the static ones.
        /// </summary>
        public KML(String file)
        {
            fileName = file;
            fileStream = new System.IO.StreamWriter(file);
            containsValidCoords = false;
            firstNonNullLatitude = "";
            firstNonNullLongitude = "";
            WriteToFileStream("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
            WriteToFileStream("<kml xmlns=\"http://www.opengis.net/kml/2.2\" xmlns:gx=\"http://www.google.com/kml/ext/2.2\">");
            WriteToFileStream("<Document>");
            AddStyleInfoToKML();
        }

        /// <summary>
        /// Creates or overwrites the file, resets the camera flags and writes the headers and
        /// styles; the path buffer is reset by BeginKMLFolder, not here.
        /// </summary>
        public static void InitializeKML(String file)
        {
            fileStream = new System.IO.StreamWriter(file);
            containsValidCoords = false;
            firstNonNullLatitude = "";
            firstNonNullLongitude = "";
            WriteToFileStream("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
            WriteToFileStream("<kml xmlns=\"http://www.opengis.net/kml/2.2\" xmlns:gx=\"http://www.google.com/kml/ext/2.2\">");
            WriteToFileStream("<Document>");
            AddStyleInfoToKML();
        }

        /// <summary>
        /// The style ids written here are what the import methods reference, with a leading '#', in
        /// styleUrl, so renaming one means changing both places.
        /// </summary>
        public static void AddStyleInfoToKML()
        {
            //Default flag icon style
            WriteToFileStream("<Style id=\"flagIcon\">");
            WriteToFileStream("<IconStyle>");
            WriteToFileStream("<Icon>");
            WriteToFileStream("<href>http://maps.google.com/mapfiles/kml/shapes/flag.png</href>");
            WriteToFileStream("</Icon>");
            WriteToFileStream("</IconStyle>");
            WriteToFileStream("</Style>");

            //Exceedance flag icon style
            WriteToFileStream("<Style id=\"cautionIcon\">");
            WriteToFileStream("<IconStyle>");
            WriteToFileStream("<color>ff00ffff</color>");  // yellow in aabbggrr notation
            WriteToFileStream("<scale>1.3</scale>");
            WriteToFileStream("<Icon>");
            WriteToFileStream("<href>http://maps.google.com/mapfiles/kml/shapes/triangle.png</href>");
            WriteToFileStream("</Icon>");
            WriteToFileStream("</IconStyle>");
            WriteToFileStream("</Style>");

            //Breadcrumb Icon style
            WriteToFileStream("<Style id=\"circleIcon\">");
            WriteToFileStream("<IconStyle>");
            WriteToFileStream("<Icon>");
            WriteToFileStream("<href>http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png</href>");
            WriteToFileStream("</Icon>");
            WriteToFileStream("</IconStyle>");
            WriteToFileStream("</Style>");

            //Integrated Measurement Icon style
            WriteToFileStream("<Style id=\"squareIcon\">");
            WriteToFileStream("<IconStyle>");
            WriteToFileStream("<color>ff00ff00</color>");  // green in aabbggrr notation
            WriteToFileStream("<scale>1.3</scale>");
            WriteToFileStream("<Icon>");
            WriteToFileStream("<href>http://maps.google.com/mapfiles/kml/shapes/placemark_square.png</href>");
            WriteToFileStream("</Icon>");
            WriteToFileStream("</IconStyle>");
            WriteToFileStream("</Style>");
        }

        //attempts to set the google maps point of view to be the location where the first measurement was taken
        public static void AddInitialCameraViewInfoToKML()
        {
            // With no valid point since initialization nothing is written and the viewer picks its
            // own view; range 400 puts the camera 400 metres from the point, and tilt 0 looks
            // straight down.
            if (containsValidCoords)
            {
                WriteToFileStream("<LookAt>");
                WriteToFileStream("<longitude>" + firstNonNullLongitude + "</longitude>");
                WriteToFileStream("<latitude>" + firstNonNullLatitude + "</latitude>");
                WriteToFileStream("<altitude>0</altitude>");
                WriteToFileStream("<heading>0</heading>");
                WriteToFileStream("<tilt>0</tilt>");
                WriteToFileStream("<range>400</range>");
                WriteToFileStream("<gx:altitudeMode>relativeToSeaFloor</gx:altitudeMode>");
                WriteToFileStream("</LookAt>");
            }
        }

        //called at the end of the program to free up resources
        public static void CleanupFileStreams()
        {
            // Can follow SaveKMLFileStream, since disposing a closed writer has no further effect;
            // nulling the field makes any later write throw until the file is reinitialized.
            if (fileStream != null)
            {
                fileStream.Dispose();
            }
            fileStream = null;
            GC.Collect();
        }

        public static void WriteToFileStream(String stringToWrite)
        {
            // Every write goes through this one writer; with no initialized file it throws, which
            // the import methods turn into a false result.
            fileStream.WriteLine(stringToWrite);
        }

        public static void SaveKMLFileStream()
        {
            // The camera view is written here, after all imports, because only then is the first
            // valid coordinate known; closing ends the document but leaves the field set.
            AddInitialCameraViewInfoToKML();
            WriteToFileStream("</Document>");
            WriteToFileStream("</kml>");

            fileStream.Close();
        }

        //writes the kml folder header
        public static void BeginKMLFolder(String name, String description)
        {
            System.GC.Collect();
            lastStartedKMLFolderName = name;
            // Resetting the buffer and count per folder makes each folder draw a path from its own
            // points only.
            finalCoordsList = new System.Text.StringBuilder();
            finalCoordsListCount = 0;
            WriteToFileStream("<Folder>");
            WriteToFileStream("<name>" + name + "</name>");
            WriteToFileStream("<description>" + description + "</description>");
        }

        //writes the closing path info to the kml file
        public static void EndKMLFolder(String name)
        {
            // A mismatched name throws before anything is written, which leaves the folder open in
            // the file.
            if (lastStartedKMLFolderName.CompareTo(name) != 0)
            {
                throw new System.Exception("Encountered an error while trying to export to the XML spreadsheet format. Worksheet names are not the same:" + name);
            }
            // One point cannot form a line, so a folder with zero or one valid coordinates gets no
            // Path placemark; with three points the element holds "x1,y1,0 x2,y2,0 x3,y3,0".
            if (finalCoordsListCount >= 2)
            {
                WriteToFileStream("<Placemark>");
                WriteToFileStream("<name>Path</name>");
                WriteToFileStream("<LineString>");
                // With tessellate set to 1, the line follows the terrain in the viewer.
                WriteToFileStream("<tessellate>1</tessellate>");
                WriteToFileStream("<coordinates>" + finalCoordsList.ToString() + "</coordinates>");
                WriteToFileStream("</LineString>");
                WriteToFileStream("</Placemark>");
            }

            WriteToFileStream("</Folder>");
        }

        //adds a point at a given coordinate
        public static void AddPlacemarkOnTheFly(String name, String description, String styleURL, String coordinates)
        {
            // Name and description are escaped before being inserted into the XML.
            WriteToFileStream("<Placemark>");
            WriteToFileStream("<name>" + System.Security.SecurityElement.Escape(name) + "</name>");
            WriteToFileStream("<description>" + System.Security.SecurityElement.Escape(description) + "</description>");
            // Unlike the text fields, styleURL and coordinates go in exactly as passed, so callers
            // must supply well-formed values.
            WriteToFileStream("<styleUrl>" + styleURL + "</styleUrl>");
            WriteToFileStream("<Point>");
            WriteToFileStream("<coordinates>" + coordinates + "</coordinates>");
            WriteToFileStream("</Point>");
            WriteToFileStream("</Placemark>");
        }

        //imports a measurement point onto the google maps
        public static bool ImportMeasurement(Measurement measurement, bool isIntegrated)
        {
            Boolean retVal = true;
            try
            {
                //round the ratio to the nearest thousandths
                try
                {
                    // double.MinValue marks a missing reading, so the placemark shows the
                    // not-available text instead; otherwise a value such as 12.34567 becomes
                    // 12.346.
                    if (measurement.PPM != double.MinValue)
                    {
                        double roundedPPM = Math.Round(measurement.PPM, 3);
                        ppmValue = roundedPPM.ToString();
                    }
                    else
                    {
                        ppmValue = Sample.DefaultReadingAsNotAvailable;
                    }
                }
                catch (Exception) { }

                // Integrated takes priority over exceedance, so an integrated measurement that is
                // also an exceedance still gets the square icon.
                icon = "#flagIcon"; //sets a point flag icon, this is the default point style
                if (isIntegrated)
                {
                    icon = "#squareIcon";
                }
                else if (measurement.IsExceedance)
                {
                    icon = "#cautionIcon";
                }

                //get the coordinate values
                coords = measurement.LongitudeStringValue + "," + measurement.LatitudeStringValue + ",0";
                // Only when both coordinates are the not-available text is the point placed at
                // 0,0,0; such points are still written as placemarks but never join the path or
                // set the camera position.
                if (coords.Equals("N/A,N/A,0"))
                {
                    coords = "0,0,0";
                }
                else
                {
                    //keep track of all of the points added so we can draw a path later
                    if (finalCoordsList.Length == 0)
                    {
                        // The first tuple goes in alone and each later one gets a leading space,
                        // so the buffer never starts with a separator.
                        finalCoordsList.Append(coords);
                    }
                    else
                    {
                        finalCoordsList.Append(" " + coords);
                    }

                    //set the first non null latitude and longitude
                    if (!containsValidCoords)
                    {
                        containsValidCoords = true;
                        firstNonNullLatitude = measurement.LatitudeStringValue;
                        firstNonNullLongitude = measurement.LongitudeStringValue;
                    }

                    finalCoordsListCount++;
                }


                // The PPM text doubles as the placemark name; the description lines are joined
                // with newlines and escaped by AddPlacemarkOnTheFly.
                AddPlacemarkOnTheFly(ppmValue, "PPM:" + ppmValue + "\nTimestamp: " + measurement.TimeStamp + "\nComment:" + measurement.Comment + "\nLatitude:" + measurement.LatitudeStringValue + "\nLongitude:" + measurement.LongitudeStringValue, icon, coords);

                //collects garbage every 500 sample points to clean up our memory
                if (count > 500)
                {
                    // count starts at zero and must exceed 500, so the first collection comes on
                    // the 502nd import and then every 501st, with measurements and breadcrumbs
                    // counted together.
                    System.GC.Collect();
                    count = 0;
                }
                count++;
            }
            catch (Exception)
            {
                // Any failure, including a missing path buffer or a closed writer, is reported
                // only through this false result, and partial lines may already be in the file.
                retVal = false;
            }

            //return the result of the export
            return retVal;
        }

        //imports a breadCrumb point onto the google maps
        public static bool ImportBreadCrumb(PositionBreadcrumb breadCrumb)
        {
            Boolean retVal = true;
            try
            {
                //get the coordinate values
                String coords = breadCrumb.Lon + "," + breadCrumb.Lat + ",0";
                // This does the same path and camera bookkeeping as ImportMeasurement, but the
                // tuple comes from Lon and Lat while the camera uses the string-valued properties.
                if (coords.Equals("N/A,N/A,0"))
                {
                    coords = "0,0,0";
                }
                else
                {
                    //keep track of all of the points added so we can draw a path later
                    if (finalCoordsList.Length == 0)
                    {
                        finalCoordsList.Append(coords);
                    }
                    else
                    {
                        finalCoordsList.Append(" " + coords);
                    }

                    //set the first non null latitude and longitude
                    if (!containsValidCoords)
                    {
                        containsValidCoords = true;
                        firstNonNullLatitude = breadCrumb.LatitudeStringValue;
                        firstNonNullLongitude = breadCrumb.LongitudeStringValue;
                    }

                    finalCoordsListCount++;
                }



                // A single-space name leaves the breadcrumb unlabelled on the map, and the circle
                // style marks it apart from measurements.
                AddPlacemarkOnTheFly(" ", "Timestamp: " + breadCrumb.TimeStamp + "\nLatitude:" + breadCrumb.Lat.ToString() + "\nLongitude:" + breadCrumb.Lon.ToString(), "#circleIcon", coords);

                //collects garbage every 500 sample points to clean up our memory
                if (count > 500)
                {
                    System.GC.Collect();
                    count = 0;
                }
                count++;
            }
            catch (Exception)
            {
                retVal = false;
            }

            //return the result of the export
            return retVal;
        }
    }
}
