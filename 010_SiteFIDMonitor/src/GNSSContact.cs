using System.IO;
using System.Xml.Serialization;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The GNSS correction source (an NTRIP caster) and the SSF file that post-processing logs to.
    /// </summary>
    public class GNSSContact
    {
        private string m_BaseType = "SingleBase";
        private string m_NtripMountPoint = string.Empty;
        private string m_NtripServerAddress = string.Empty;
        private int m_NtripServerPort;
        private string m_NtripUsername = string.Empty;
        private string m_NtripServerPassword = string.Empty;
        private string m_SSFFileLocation = string.Empty;

        /// <summary>"SingleBase" or "VRS", as the BaseType valid values give them.</summary>
        public string BaseType
        {
            get { return m_BaseType; }
            set { m_BaseType = value; }
        }

        /// <summary>Empty until one is picked from the caster's source table.</summary>
        public string NtripMountPoint
        {
            get { return m_NtripMountPoint; }
            set { m_NtripMountPoint = value; }
        }

        public string NtripServerAddress
        {
            get { return m_NtripServerAddress; }
            set { m_NtripServerAddress = value; }
        }

        /// <summary>0 when not set.</summary>
        public int NtripServerPort
        {
            get { return m_NtripServerPort; }
            set { m_NtripServerPort = value; }
        }

        public string NtripUsername
        {
            get { return m_NtripUsername; }
            set { m_NtripUsername = value; }
        }

        public string NtripServerPassword
        {
            get { return m_NtripServerPassword; }
            set { m_NtripServerPassword = value; }
        }

        /// <summary>The SSF file's name, without a folder.</summary>
        public string SSFFileLocation
        {
            get { return m_SSFFileLocation; }
            set { m_SSFFileLocation = value; }
        }

        public GNSSContact Clone()
        {
            return (GNSSContact)MemberwiseClone();
        }

        /// <summary>The SSF file's full path, in the SSF folder of the program's user files.</summary>
        [XmlIgnore]
        public string SSFFileLocationPath
        {
            get { return SiteMasterData.RootDirectory + Path.DirectorySeparatorChar + "SSF" + Path.DirectorySeparatorChar + m_SSFFileLocation; }
        }
    }
}
