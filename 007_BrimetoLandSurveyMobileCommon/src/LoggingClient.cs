using System;
using System.Collections.Generic;
using System.Text;
using System.Reflection;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Offers simple SRM logging for any application connecting to the SRM Logging LS.
    /// </summary>
    public static class LoggingClient
    {
        static string appName;

        static LoggingClient()
        {
            appName = "?";
            started = false;
            // This is evaluated when the static constructor runs, so the "calling" assembly is the
            // one that first touched LoggingClient. It supplies both the default source name and
            // the version logged at session start.
            assem = Assembly.GetCallingAssembly();
            if (assem == null)
            {
                //if the calling assembly is null, we can get the executing assembly as a fallback
                assem = Assembly.GetExecutingAssembly();
            }
            appName = assem.GetName().Name;
        }

        /// <summary>
        /// Logs a message to the SRM Logging LS.
        /// </summary>
        /// <param name="severity"></param>
        /// <param name="text"></param>
        public static void Log(Severity severity, string text)
        {
            // Every log call first makes sure a SessionStart entry has been written once for this
            // process.
            Start();

            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Logging");
            query["Action"] = "AppendToLog";
            query["Source"] = appName;
            query["Severity"] = severity.ToString();
            // The text is escaped because it is embedded in XML elements sent to the service.
            query.RunQuery("<text>" + query.Escape(text) + "</text>");
        }

        /// <summary>
        /// Logs a message to the SRM Logging LS.
        /// </summary>
        /// <param name="severity"></param>
        /// <param name="text"></param>
        /// <param name="textArgs"></param>
        public static void Log(Severity severity, string text, params object[] textArgs)
        {
            Start();

            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Logging");
            query["Action"] = "AppendToLog";
            query["Source"] = appName;
            query["Severity"] = severity.ToString();
            // string.Format throws when the text holds braces that do not match textArgs.
            query.RunQuery("<text>" + query.Escape(string.Format(text, textArgs)) + "</text>");
        }

        /// <summary>
        /// Logs a collection of messages to the SRM Logging LS.
        /// </summary>
        /// <param name="severity"></param>
        /// <param name="collection">The collection.</param>
        public static void Log(Severity severity, IEnumerable<string> collection)
        {
            Start();

            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Logging");
            query["Action"] = "AppendToLog";
            query["Source"] = appName;
            query["Severity"] = severity.ToString();

            StringBuilder sb = new StringBuilder();
            foreach (string s in collection)
            {
                // Each string becomes its own text element, so the whole collection goes to the
                // service in one query.
                sb.Append("<text>" + query.Escape(s) + "</text>");
            }
            query.RunQuery(sb.ToString());
        }

        public static void SLSTrafficLogging(bool enabled)
        {
            Start();

            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Logging");
            query["Action"] = enabled ? "StartSLSTrafficLogging" : "StopSLSTrafficLogging";
            query.RunQuery();
        }
        public static bool IsSLSTrafficLogging(bool enabled)
        {
            Start();

            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Logging");
            query["Action"] = "IsSLSTrafficLogging";
            if (query.RunQuery())
            {
                return query["Result"] == "True";
            }
            return false;
        }

        /// <summary>
        /// These are set in the static constructor, which runs before any method here.
        /// </summary>
        static bool started;
        static Assembly assem;



		/// <summary>
		/// Log session start marker using a specified application name, which can be used with the host name to produce a unique label for the log.
		/// This does nothing after starting the first time.
		/// </summary>
		public static void Start(string applicationName)
		{
			if (!started)
			{
				// Set before logging, because Log calls Start again. Without it the recursion
				// would never end.
				started = true;
				Version version = assem.GetName().Version;
				
				if (!string.IsNullOrEmpty(applicationName))
				{
					// A name passed to the first Start renames the source for all later entries.
					// Names passed after that are ignored.
					appName = applicationName;
				}
				
				string valueString = LogCentral.Entry(appName, "SessionStart", string.Format("v{0}.{1}.{2:00#}.{3}", version.Major, version.Minor, version.Build, version.Revision));
				Log(Severity.Persistent, valueString);
			}
		}

        /// <summary>
        /// Log session start marker. This does nothing after starting the first time.
        /// </summary>
        public static void Start()
        {
            Start(string.Empty);
        }

        public static void End(string applicationName)
        {
            // With no prior Start, End writes nothing. The started flag is never cleared, so End
            // can be logged more than once.
            if (started)
            {
                if (!string.IsNullOrEmpty(applicationName))
                {
                    appName = applicationName;
                }

                string valueString = LogCentral.Entry(appName, "SessionEnd");
                Log(Severity.Persistent, valueString);
            }
        }

        public static void End()
        {
            End(string.Empty);
        }
    }
}
