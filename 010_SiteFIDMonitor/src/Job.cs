
namespace SiteFID_Monitor
{
    public class Job
    {
        #region Constructors
        
        /// <summary>
        /// Starts with an empty reference rather than null so LoadedReferenceFile can be read
        /// before any job is loaded.
        /// </summary>
        public Job()
        {
            m_LoadedReferenceFile = new PFT.Site.ExternalFileReference();
        }

        #endregion

        #region Methods
        /// <summary>
        /// Replaces the reference; passing null is allowed here but later FileName reads would
        /// fail.
        /// </summary>
        public void SetJob(PFT.Site.ExternalFileReference loadedFile)
        {
            this.m_LoadedReferenceFile = loadedFile;
        }

        #endregion

        #region Properties

        private PFT.Site.ExternalFileReference m_LoadedReferenceFile; 
        /// <summary>
        /// This property contains an ExternalFileReference that contains the
        /// Filename and Filetype (Master or Template) of the loaded master or template.
        /// </summary>
        public PFT.Site.ExternalFileReference LoadedReferenceFile
        {
            get { return m_LoadedReferenceFile; }
            set { m_LoadedReferenceFile = value; }
        }

        #endregion
    }
}
