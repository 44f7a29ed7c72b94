/*
 * Builds single-line text records prefixed with "#LC" for the LogCentral format: a header carrying
 * the increment value, session metadata such as start time, hardware, language and culture, and
 * application entries with optional bracketed information. Each method only formats and returns a
 * string, and writing it anywhere is left to the caller.
 */
using System;
using System.Globalization;
using System.Text;
using System.Collections.Generic;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Handles logging entry formats for the LogCentral log parsing software
    /// </summary>
    public static class LogCentral
    {
        /// <summary>
        /// Written into the header as its first field, so Header() yields "#LC LogCentral [2|TA]".
        /// </summary>
        public static readonly int increment = 2;

        public static string Header()
        {
            return string.Format("#LC LogCentral [{0}|TA]", increment);
        }

        public static string StartTime(DateTime dt)
        {
            StringBuilder sb = new StringBuilder();
            // The "u" pattern prints the value as given with a trailing Z and does not convert
            // local time to UTC, so the text is only UTC when dt already is.
            sb.AppendFormat("#LC StartTime [{0}]", dt.ToString("u"));
            return sb.ToString();
        }

        public static string Hardware(string model, string serial)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("#LC Hardware [{0}|{1}]", model, serial);
            return sb.ToString();
        }

        public static string Language(string language)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("#LC Language [{0}]", language);
            return sb.ToString();
        }

        public static string Culture()
        {
            return string.Format("#LC Culture [{0}|{1}]", CultureInfo.CurrentCulture.Name, CultureInfo.CurrentCulture.EnglishName);
        }

        public static string Entry(string appName, string content)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("#LC [{0}|{1}]", appName, content);
            return sb.ToString();
        }

        public static string Entry(string appName, string content, string information)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("#LC [{0}|{1}] [{2}]", appName, content, information);
            return sb.ToString();
        }

        public static string Entry(string appName, string content, IEnumerable<string> information)
        {
            StringBuilder sb = new StringBuilder();
            // Items are joined with "|" inside one bracket pair, with no separator before the
            // first, so an empty sequence gives "[]".
            sb.AppendFormat("#LC [{0}|{1}] [", appName, content);
            int i = 0;
            foreach (string s in information)
            {
                if (i++ > 0) sb.Append("|");
                sb.Append(s);
            }
            sb.Append("]");
            return sb.ToString();
        }

        /// <summary>
        /// A call like Entry("App", "Start", 1, "x") produces "#LC [App|Start] [1|x]", while a
        /// single string third argument binds to the string overload instead.
        /// </summary>
        public static string Entry(string appName, string content, params object[] objects)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("#LC [{0}|{1}] [", appName, content);
            int i = 0;
            foreach (object o in objects)
            {
                if (i++ > 0) sb.Append("|");
                sb.Append(o.ToString());
            }
            sb.Append("]");
            return sb.ToString();
        }
    }
}
