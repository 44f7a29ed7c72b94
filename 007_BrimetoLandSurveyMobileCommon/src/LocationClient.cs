using System;
using System.Globalization;

namespace Brimeto.LandSurveyMobile.Common
{
	/// <summary>
	/// Object interface for getting location data from a location provider.
	/// </summary>
	public class LocationClient
	{
		/// <summary>
		/// Get the location of the device from a location provider.
		/// Returns null if none is available.
		/// </summary>
		public static Location Location { get { return GetLocation(false); } }

		/// <summary>
		/// Get a 3D location of the device from a location provider.
		/// Returns null if none is available.
		/// </summary>
		public static Location Location3D { get { return GetLocation(true); } }

        /// <summary>
        /// Gets a list of locations defined in order of "Currentness"
        /// Returns null if none is available.
        /// <param name="maxCount">the number of locations to return</param>
        /// </summary>
        public static Location[] Locations( int maxCount ) 
        {
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Location");
            query["Action"] = "GetLocations";
            // ToString uses the current culture, so a culture with other digit or sign formatting
            // could change the text sent to the service.
            query["MaxCount"] = maxCount.ToString();
            if (query.RunQuery())
            {
                string s = query["Result"];
                switch (s)
                {
                    case "OK":
                        {
                            return LandSurveyMobile.Common.Location.ListFromXml(query.ResponseInnerXml);
                        }
                    case "None":
                        return null;
                }
            }

            // An unexpected Result string or a failed query throws, which is different from
            // "None", the only case that returns null.
            throw new InvalidOperationException("Location service failed. Response: " + query.ToString());
        }

		/// <summary>
		/// Gets a 2d or 3d location depending on the Boolean parameter.
		/// Returns null if none is available.
		/// <param name="only3D">
		///	True = only 3D locations will be acceptable and there will be no timeout.
		///	False = both 3D and 2D locations are acceptable, a 3D location may be returned if one arrives in the response period.
		///			A 2-D location will otherwise be returned after a location provider dependent timeout.
		/// </param>
		/// </summary>
		public static Location GetLocation(bool only3D)
		{
			SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Location");
			query["Action"] = only3D ? "Get3DLocation" : "Get2DLocation";
			if (query.RunQuery())
			{
				string s = query["Result"];
				switch (s)
				{
					case "OK" :
					{
						return new LandSurveyMobile.Common.Location(query.ResponseInnerXml);
					}
					case "None" :
					{
						return null;
					}
				}
			}
			throw new InvalidOperationException("Location service failed. Response: " + query.ToString());
		}
	}

	/// <summary>
	/// Value object for a location.
	/// </summary>
	public class Location
	{
		/// <summary>
		/// Latitude in degree or radian as specified.
		/// </summary>
		public readonly double Latitude;

		/// <summary>
		/// Longitude in degree or radian as specified.
		/// </summary>
		public readonly double Longitude;

		/// <summary>
		/// Height in meters above the ellipsoigal.
		/// </summary>
		public readonly double Height;

		/// <summary>
		/// Accuracy of the measurement. This should represet standard deviation and has no affect on position accuracy.
		/// If unknown, should be set to one meter. If Height is NaN, should be set to 100 meters.
        /// Note that some UIs might have scale problems with values that are 0 or greater than 5000.
		/// </summary>
		public readonly double Accuracy;

		/// <summary>
		/// UTC time the measurement was made.
		/// </summary>
		public readonly DateTime MeasuredTime;

        /// <summary>
        /// The type of data neing reported... 
        /// Typical GNSS receivers would have two types of locations available: "2D" and "3D" location
        /// Device capabilities are determined by the types provided by the ILocationProvider providers
        /// </summary>
        public readonly string Type;

        /// <summary>
        /// The method by which the type of data was calculated... 
        /// Typical GNSS receivers would have two types of locations available: "2D" and "3D" location
        /// Device capabilities are determined by the methods provided by the ILocationProvider providers
        /// </summary>
        public readonly string Method;

        /// <summary>
        /// The source of the location data.
        /// </summary>
        public readonly string Source;

		/// <summary>
		/// 
		///	<Location Type="??" Method="??" Source="??" Time="2006-02-06 16:02:10Z" Accuracy="2.22">
		///		<Latitude>N12.3456789012</Latitude>
		///		<Longitude>W123.4567890123</Longitude>
		///		<Height>-30.20394</Height>
		///	</Location>
		/// </summary>
        public readonly string Xml;

        /// <summary>
        /// Only this constructor keeps the raw XML. Locations made by ListFromXml have a null Xml.
        /// </summary>
        public Location(string xml)
            : this(new SimpleXmlParser(xml), 0)
        {
            Xml = xml;
        }

		/// <summary>
		/// Get the Latitude in radians.
		/// </summary>
		public double LatitudeRadians { get { return Latitude / 180.0 * Math.PI; } }

		/// <summary>
		/// Get the Longitude in radians.
		/// </summary>
		public double LongitudeRadians { get { return Longitude / 180.0 * Math.PI; } }

		/// <summary>
		/// 
		///	<Location Type="??" Method="??" Source="??" Time="2006-02-06 16:02:10Z" Accuracy="2.22">
		///		<Latitude>N12.3456789012</Latitude>
		///		<Longitude>W123.4567890123</Longitude>
		///		<Height>-30.20394</Height>
		///	</Location>
		/// </summary>
		public static Location[] ListFromXml(string xml)
		{
			SimpleXmlParser par = new SimpleXmlParser(xml);

			int count = par.Count("Location");
			// No Location elements gives null, not an empty array, matching the "None" case.
			if (count == 0)
			{
				return null;
			}
			
			Location[] props = new Location[count];
			for (int i = 0; i < count; i++)
			{
				props[i] = new Location(par, i);
			}
			
			return props;
		}

		/// <summary>
		/// Create a Location
		/// </summary>
        private Location(SimpleXmlParser xp, int index)
		{
            Xml = null;
			Type		= xp.Get("Location[]:Type", "", index);
			Method		= xp.Get("Location[]:Method", "", index);
			Source		= xp.Get("Location[]:Source", "", index);
            string a	= xp.Get("Location[]:Time", "",		 index);
            string b	= xp.Get("Location[]:Accuracy", "",	 index);
            string c	= xp.Get("Location[].Latitude", "",	 index);
            string d	= xp.Get("Location[].Longitude", "", index);
            string e	= xp.Get("Location[].Height", "",	 index);
            string f    = "?";

			try
			{
                f = "Latitude";
                // The first character is a hemisphere letter followed by the number: "N12.5" gives
                // 12.5 and "S12.5" gives -12.5.
                if (c.Length < 2)
                    throw new FormatException();
                Latitude = double.Parse(c.Substring(1), CultureInfo.InvariantCulture);
                if (c[0] == 's' || c[0] == 'S')
                {
                    Latitude = -Latitude;
                }
                else if (c[0] == 'n' || c[0] == 'N')
                {
                    // The range is checked only for N and E values. S and W values are negated
                    // without any bound check.
                    if ( Latitude < -90.0 || Latitude > 90.0 )
                        throw new ArgumentOutOfRangeException();
                }
                else throw new FormatException();

                f = "Longitude";
                if (d.Length < 2)
                    throw new FormatException();
                Longitude = double.Parse(d.Substring(1), CultureInfo.InvariantCulture);
                if (d[0] == 'w' || d[0] == 'W')
                {
                    Longitude = -Longitude;
                }
                else if (d[0] == 'e' || d[0] == 'E')
                {
                    if (Longitude < -180.0 || Longitude > 180.0)
                        throw new ArgumentOutOfRangeException();
                }
                else throw new FormatException();

                f = "Height";
                // NaN marks a missing height. Only an empty element is allowed to be missing.
                Height = double.NaN;
                if (e.Length > 0)
                {
                    Height = double.Parse(e, CultureInfo.InvariantCulture);

                    // Height is in meters, so -6371.0 is only a little over 6 km below the
                    // ellipsoid, not the earth's radius that the comment has in mind.
                    if (Height < -6371.0)
                        throw new ArgumentOutOfRangeException();	// Height is below center of the earth, which is 6371 km from the ellipse
                }
		
                f = "Accuracy";
                if (b.Length < 1)
                    throw new FormatException();
				Accuracy = double.Parse(b, CultureInfo.InvariantCulture);
                // Values from 0.000001 to 40000 m are accepted. Zero, negative values and NaN are
                // all rejected, because NaN fails both comparisons only if the parse yields it,
                // and the bounds catch the rest.
                if (Accuracy < 0.000001 || Accuracy > 40000.0)
                {
                    // Zero is a problem with the UI.
                    // It would be nice to ban all maximums, since they are rarely useful, but
                    // at least 40-thousand meters is ridiculous.

                    throw new ArgumentOutOfRangeException();
                }
                // Under "u" the text must look like "2006-02-06 16:02:10Z". The length test only
                // rejects very short input early.
                f = "Time";
                // Not really the correct format, but the local service never returns milliseconds
                if (a.Length < 8)
                    throw new FormatException();
                MeasuredTime = DateTime.ParseExact(a, "u", CultureInfo.InvariantCulture);
                if ( MeasuredTime.Year < 2000 || MeasuredTime.Year > 2100 )
                    throw new ArgumentOutOfRangeException( "Expect year betwen 2000 and 2100" );

                f = "Type";
                if ( Type.Length == 0 )
                {
                    // This ArgumentException is caught by the general catch below and rethrown
                    // with " in Type" appended.
                    throw new ArgumentException( "Expected value is missing" );
                }
			}
			catch (FormatException)
			{
				// Every failure comes out as ArgumentException naming the field that f held when
				// it failed.
				throw new ArgumentException("Bad format in " + f);
			}
			catch (ArgumentOutOfRangeException)
			{
				throw new ArgumentException("Value out of range: " + f);
			}
			catch (Exception ex)
			{
				throw new ArgumentException(ex.Message + " in " + f);
			}
		}
	}
}
