using System;
using System.IO;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The program's data folders, all under the application data folder, and the global
    /// configuration shared by every site. The folders are not created here; their users create
    /// them when they write.
    /// </summary>
    public class SiteMasterData
    {
        private SiteGlobalConfig m_SiteGlobalConfig = new SiteGlobalConfig();

        /// <summary>The application data folder without its trailing separator.</summary>
        private static string DataRoot
        {
            get { return Norlanor.NorlanorCore.Instance.EnvironmentManager.AppDataPath.TrimEnd(Path.DirectorySeparatorChar); }
        }

        /// <summary>System files shared by the programs of the data folder.</summary>
        public static string BrimetoDataSystemFilesDirectory
        {
            get { return DataRoot + Path.DirectorySeparatorChar + "System files"; }
        }

        /// <summary>The user's files: exports, verifications and backgrounds.</summary>
        public static string BrimetoDataUserDirectory
        {
            get { return DataRoot + Path.DirectorySeparatorChar + "User"; }
        }

        /// <summary>This program's folder among the user's files; the legacy upgrade creates it.</summary>
        public static string RootDirectory
        {
            get { return BrimetoDataUserDirectory + Path.DirectorySeparatorChar + "SEMonitor"; }
        }

        /// <summary>Holds sites.xml, UserSettings.xml and the coordinate system files.</summary>
        public static string ProgramDataDirectory
        {
            get { return BrimetoDataSystemFilesDirectory + Path.DirectorySeparatorChar + "SEMonitor"; }
        }

        /// <summary>One folder a site, with its maps beneath.</summary>
        public static string SiteDataDirectory
        {
            get { return ProgramDataDirectory + Path.DirectorySeparatorChar + "Sites"; }
        }

        public static string CalibrationVerificationDirectory
        {
            get { return RootDirectory + Path.DirectorySeparatorChar + "Verification"; }
        }

        public SiteGlobalConfig SiteGlobalConfig
        {
            get { return m_SiteGlobalConfig; }
            set { m_SiteGlobalConfig = value; }
        }
    }
}
