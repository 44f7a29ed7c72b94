using System;

using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Provides a central or standard set of functions for consistenting 
    /// logging entries.  Originally meant to be used in debugging and
    /// transactions for logfiles.
    /// </summary>
    public static class LogCentral
    {
        /// <summary>
        /// Holds the increment number that is shared across all functions
        /// </summary>
        public static readonly int increment  = 1;
        
        /// <summary>
        /// Creates the header for logging to a file
        /// </summary>
        /// <returns></returns>
        public static string Header()
        {
            // Yields "#SE(ProSEM) LogCentral [1|ProSEM]" while increment is 1.
            return string.Format("#SE(ProSEM) LogCentral [{0}|ProSEM]", increment);
        }

       /// <summary>
       /// Creates the Startime/Date time
       /// </summary>
       /// <param name="dt"></param>
       /// <returns></returns>
        public static string StartTime(DateTime dt)
        {
            StringBuilder log = new StringBuilder();
            // "u" is the universal sortable pattern yyyy-MM-dd HH:mm:ssZ. The value is not
            // converted to UTC first, so the Z is appended to the time as given.
            log.AppendFormat("#SF StartTime [{0}]", dt.ToString("u"));
            return log.ToString();
        }

        public static string Hardware(string model, string serial)
        {
            StringBuilder log = new StringBuilder();
            // Null model or serial is written as an empty field.
            log.AppendFormat("#SF Hardware [{0}|{1}]", model,serial);
            return log.ToString();
        }


        /// <summary>
        /// Creates the Language portion
        /// </summary>
        /// <param name="language"></param>
        /// <returns></returns>
        public static string Language(string language)
        {
            StringBuilder log = new StringBuilder();
            log.AppendFormat("#SF Language [{0}]", language);
            return log.ToString();
        }

        /// <summary>
        /// Creates the language C string name and ISO standard English name
        /// </summary>
        /// <returns></returns>
        public static string Culture()
        {
            // Reads CurrentCulture at call time, so a culture change later in the run is reflected
            // in the next call.
            return string.Format("#SF Culture [{0}|{1}]", System.Globalization.CultureInfo.CurrentCulture.Name, System.Globalization.CultureInfo.CurrentCulture.EnglishName);
        }

        /// <summary>
        /// Creates a basic entry
        /// </summary>
        /// <param name="appName"></param>
        /// <param name="content"></param>
        /// <returns></returns>
        public static string Entry(string appName, string content)
        {
            StringBuilder writeStringBuilder = new StringBuilder();
            // Example: Entry("App", "Start") gives "#SF [App|Start]".
            writeStringBuilder.AppendFormat("#SF [{0}|{1}]", appName, content);
            return writeStringBuilder.ToString();
        }

        /// <summary>
        /// Creates a basic entry
        /// </summary>
        /// <param name="appName"></param>
        /// <param name="content"></param>
        /// <param name="information"></param>
        /// <returns></returns>
        public static string Entry(string appName, string content, string information)
        {
            StringBuilder writeStringBuilder = new StringBuilder();
            // A call with a single string third argument binds here, not to the params overload,
            // e.g. "#SF [App|Start] [info]".
            writeStringBuilder.AppendFormat("#SF [{0}|{1}] [{2}]", appName, content, information);
            return writeStringBuilder.ToString();
        }

        /// <summary>
        /// Creates a basic entry
        /// </summary>
        /// <param name="appName"></param>
        /// <param name="content"></param>
        /// <param name="objects"></param>
        /// <returns></returns>
        public static string Entry(string appName, string content, params object[] objects)
        {
            StringBuilder writeStringBuilder = new StringBuilder();
            // Example: Entry("App", "Read", 5, 2.1) gives "#SF [App|Read] [5|2.1]". With no extra
            // arguments the result ends in "[]".
            writeStringBuilder.AppendFormat("#SF [{0}|{1}] [", appName, content);
            int i = 0;
            foreach (object item in objects)
            {
                if (i++ > 0)
                {
                    writeStringBuilder.Append("|");
                }
                // A null element throws NullReferenceException here, and a null array throws at
                // the foreach.
                writeStringBuilder.Append(item.ToString());
            }
            writeStringBuilder.Append("]");
            return writeStringBuilder.ToString();
        }

        /// <summary>
        /// Creates a basic entry
        /// </summary>
        /// <param name="appName"></param>
        /// <param name="content"></param>
        /// <param name="information"></param>
        /// <returns></returns>
        public static string Entry(string appName, string content, IEnumerable<string> information)
        {
            StringBuilder writeStringBuilder = new StringBuilder();
            writeStringBuilder.AppendFormat("#SF [{0}|{1}] [", appName, content);
            int i = 0;
            // A null sequence throws, but null items are appended as empty fields.
            foreach (string item in information)
            {
                if (i++ > 0)
                {
                    writeStringBuilder.Append("|");
                }
                writeStringBuilder.Append(item);
            }
            writeStringBuilder.Append("]");
            return writeStringBuilder.ToString(); 
        }
    }
}
