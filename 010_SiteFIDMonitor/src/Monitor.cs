using System.Windows;
using System.Windows.Forms;

using Norlanor;
using Norlanor.Forms;
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;
using NW = Norlanor.Workflow;

namespace SiteFID_Monitor
{
    /// <summary>
    /// ValidateMapLayerJob.
    /// When the user saves edits to a site map we must validate the data entered.
    /// If data is valid the workflow continues to "Save", otherwise to "Fail".
    /// </summary>
    public class ValidateMapLayerJob : HeadlessJob
    {
        /// <summary>
        /// TempSite is never read by Start; only TempMap is validated.
        /// </summary>
        private SiteMap m_TempMap;
        private Site m_TempSite;
        private string m_validationError;

        public Site TempSite
        {
            get { return m_TempSite; }
            set { m_TempSite = value; }
        }

        public SiteMap TempMap
        {
            get { return m_TempMap; }
            set { m_TempMap = value; }
        }

        public string ValidationError
        {
            get { return m_validationError; }
            set { m_validationError = value; }
        }

        /// <summary>
        /// Always ends in "Save" or "Fail"; ValidationError holds the reason for the caller.
        /// </summary>
        public override void Start()
        {
            // Cleared on every run, so an error left by an earlier start cannot force a second run
            // to "Fail".
            m_validationError = string.Empty;

            if (m_TempMap != null)
            {
                //Site Map must have a description
                if (string.IsNullOrEmpty(m_TempMap.Description))
                {
                    m_validationError = "MSG.SiteMapDescriptionRequired";
                }
                //Site Map must have a filename
                else if (string.IsNullOrEmpty(m_TempMap.FileName))
                {
                    m_validationError = "MSG.SiteMapFileNameRequired";
                }
            }
            else
            {
                // Unlike the other two outcomes this is literal text, not a "MSG." key.
                m_validationError = "ERROR. No Site Map Data.";
            }

            // The only branch point: an empty error means every check passed. Only one error is
            // kept, and a missing description hides a missing file name.
            if (string.IsNullOrEmpty(m_validationError))
            {
                SetState("Save");
            }
            else
            {
                SetState("Fail");
            }
        }
    }

    /// <summary>
    /// Replaces a site with a new site.
    /// </summary>
    public class ReplaceSiteJob : HeadlessJob
    {
        private Site m_originalSite;
        private Site m_newSite;

        public Site OriginalSite
        {
            get { return m_originalSite; }
            set { m_originalSite = value; }
        }

        public Site NewSite
        {
            get { return m_newSite; }
            set { m_newSite = value; }
        }

        public override void Start()
        {
            // If either site is null, nothing is replaced, yet the job still reports "Done", so
            // the workflow cannot tell a skipped replace from a done one.
            if (m_originalSite != null && m_newSite != null)
            {
                SiteEventService.ReplaceSite(m_originalSite, m_newSite);
            }

            SetState("Done");
        }
    }
}
