/*
 * Asks the local survey service for its version by sending a query named "SLS_Info" with the
 * action "GetSlsVersion", then reads the reply fields from the same query object. When RunQuery
 * reports failure, an empty string comes back.
 */
using System;
using System.Globalization;

namespace Brimeto.LandSurveyMobile.Common
{
    public static class SlsInfoClient
    {
        public static string Version()
        {
            Common.SurveyLocalServiceQuery surveyServiceQuery = new SurveyLocalServiceQuery("SLS_Info");
            surveyServiceQuery["Action"] = "GetSlsVersion";
            if (surveyServiceQuery.RunQuery())
                return surveyServiceQuery["VersionString"];
            return string.Empty;
        }

        public static string Version(out int major, out int minor, out int revision, out int build)
        {
            // All four outputs stay -1 when the query fails, so callers can tell a failed query
            // from a real zero component.
            major = -1;
            minor = -1;
            revision = -1;
            build = -1;
            
            Common.SurveyLocalServiceQuery surveyServiceQuery = new SurveyLocalServiceQuery("SLS_Info");
            surveyServiceQuery["Action"] = "GetSlsVersion";           
            if (surveyServiceQuery.RunQuery())
            {
                // Invariant culture keeps parsing independent of the device locale; a non-numeric
                // reply value throws here instead of leaving -1.
                major = Int32.Parse(surveyServiceQuery["VersionMajor"], CultureInfo.InvariantCulture);
                minor = Int32.Parse(surveyServiceQuery["VersionMinor"], CultureInfo.InvariantCulture);
                revision = Int32.Parse(surveyServiceQuery["VersionRevision"], CultureInfo.InvariantCulture);
                build = Int32.Parse(surveyServiceQuery["VersionBuild"], CultureInfo.InvariantCulture);
                return surveyServiceQuery["VersionString"];
            }
            return string.Empty;
        }
    }
}
