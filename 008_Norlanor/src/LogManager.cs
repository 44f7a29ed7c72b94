/*
 * Appends timestamped log lines to one file under the application data folder, shared by all
 * threads. A level mask filters each call before any text is built. It admits every level until
 * Configure copies the configuration's mask. The file is opened on the first line that passes the
 * mask and stays open until ShutDown; after that, the next passing line opens it again in append
 * mode.
 */
using System;
using System.IO;
using System.Text;

namespace Norlanor
{
    /// <summary>
    /// Writes log lines to AppDataPath + "Norlanor.log". Usable before Configure (everything is
    /// written then); Configure applies the level mask of the configuration. Thread-safe.
    /// </summary>
    public static class LogManager
    {
        public const string LOG_FILE_NAME = "Norlanor.log";

        private static readonly object s_lock = new object();
        private static LogLevel s_levels = LogLevel.ALL;
        /// <summary>
        /// Null until the first line is written and again after ShutDown; it is read and replaced
        /// only under s_lock.
        /// </summary>
        private static StreamWriter s_writer;

        /// <summary>
        /// Full path of the log file.
        /// </summary>
        public static string LogFilePath
        {
            // Plain concatenation, so AppDataPath must already end in a directory separator.
            get { return NorlanorCore.Instance.EnvironmentManager.AppDataPath + LOG_FILE_NAME; }
        }

        public static void Configure()
        {
            Configuration.NorlanorConfig config = NorlanorCore.Instance.NorlanorConfig;
            // Without a configuration, the current mask (ALL at start) is kept.
            if (config != null)
                s_levels = config.LogLevel;
        }

        public static void Log(LogLevel level, string logger, string message)
        {
            Log(level, logger, message, null);
        }

        public static void Log(LogLevel level, string logger, string message, Exception ex)
        {
            if ((s_levels & level) == 0)
                return;

            StringBuilder sb = new StringBuilder();
            sb.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            // Padding to five characters lines the messages up; for example, WARN becomes "WARN ".
            sb.Append(' ').Append(level.ToString().PadRight(5));
            sb.Append(" [").Append(logger).Append("] ").Append(message);
            if (ex != null)
                sb.AppendLine().Append(ex.ToString());

            lock (s_lock)
            {
                try
                {
                    // Creating the folder first lets the appending writer open the file on a fresh
                    // machine, and AutoFlush passes each line on to the file at once.
                    if (s_writer == null)
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(LogFilePath));
                        s_writer = new StreamWriter(LogFilePath, true);
                        s_writer.AutoFlush = true;
                    }
                    s_writer.WriteLine(sb.ToString());
                }
                catch (IOException)
                {
                    // A log that cannot be written must not stop the application.
                }
            }
        }

        public static void LogFormat(LogLevel level, string logger, string format, params object[] args)
        {
            // Checking the mask here skips string.Format for lines that would be dropped.
            if ((s_levels & level) != 0)
                Log(level, logger, string.Format(format, args));
        }

        public static void LogMemory(LogLevel level, string logger)
        {
            EnvironmentManager env = NorlanorCore.Instance.EnvironmentManager;
            LogFormat(level, logger, "Memory: {0} MB available of {1} MB", env.AvailablePhysMemory, env.TotalPhysMemory);
        }

        public static void ShutDown()
        {
            lock (s_lock)
            {
                if (s_writer != null)
                {
                    s_writer.Close();
                    s_writer = null;
                }
            }
        }
    }
}
