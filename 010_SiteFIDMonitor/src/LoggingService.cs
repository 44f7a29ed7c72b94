using System;
using System.Collections.Generic;
using System.IO;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The program's log. Log queues a line, "yyyy-MM-dd HH:mm:ss L text" with L the level
    /// ('E', 'W' or 'I'); Initialize, run on its own thread from the start, writes the queue to
    /// SiteFID_Monitor.log in the program data folder until OnShutdown, which writes what is left.
    /// </summary>
    public static class LoggingService
    {
        public enum Priority
        {
            Error,
            Warning,
            Information
        }

        private static readonly Queue<string> s_lines = new Queue<string>();
        private static bool s_running;

        private static string LogFilePath
        {
            get { return SiteMasterData.ProgramDataDirectory + Path.DirectorySeparatorChar + "SiteFID_Monitor.log"; }
        }

        public static void Log(char level, string text)
        {
            lock (s_lines)
            {
                s_lines.Enqueue(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + level + " " + text);
                System.Threading.Monitor.Pulse(s_lines);
            }
        }

        public static void Log(Priority priority, string text)
        {
            Log(priority.ToString()[0], text);
        }

        /// <summary>Writes queued lines until OnShutdown.</summary>
        public static void Initialize()
        {
            lock (s_lines)
            {
                s_running = true;
                while (s_running)
                {
                    Flush();
                    System.Threading.Monitor.Wait(s_lines, 1000);
                }
            }
        }

        public static void OnShutdown()
        {
            lock (s_lines)
            {
                s_running = false;
                Flush();
                System.Threading.Monitor.Pulse(s_lines);
            }
        }

        /// <summary>Appends the queued lines to the log file; called with the queue locked.</summary>
        private static void Flush()
        {
            if (s_lines.Count == 0)
            {
                return;
            }
            try
            {
                Directory.CreateDirectory(SiteMasterData.ProgramDataDirectory);
                using (StreamWriter writer = new StreamWriter(LogFilePath, true))
                {
                    while (s_lines.Count > 0)
                    {
                        writer.WriteLine(s_lines.Dequeue());
                    }
                }
            }
            catch (IOException)
            {
                // The lines stay queued for the next pass.
            }
        }
    }
}
