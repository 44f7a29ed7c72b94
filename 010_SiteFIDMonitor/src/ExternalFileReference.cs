namespace PFT.Site
{
    /// <summary>
    /// A file a scan or setting refers to by name, with its kind: "MASTER", "COORDINATE SYSTEM",
    /// "BACKGROUND" or "VERIFICATION". The program's files use it through a global using of
    /// PFT.Site (see SiteFIDMonitor.csproj).
    /// </summary>
    public class ExternalFileReference
    {
        private string m_FileName = string.Empty;
        private string m_FileType = string.Empty;

        public ExternalFileReference()
        {
        }

        public ExternalFileReference(string fileName, string fileType)
        {
            m_FileName = fileName;
            m_FileType = fileType;
        }

        public string FileName
        {
            get { return m_FileName; }
            set { m_FileName = value; }
        }

        public string FileType
        {
            get { return m_FileType; }
            set { m_FileType = value; }
        }
    }
}
