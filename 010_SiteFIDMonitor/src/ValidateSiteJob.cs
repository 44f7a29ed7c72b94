/*
 * Headless workflow step that validates a site before it is saved. It ends in state "Done" when
 * the site is valid, or "Fail" with a message key in ValidationError. Checks run in a fixed order
 * and the first failure wins: ID present, name present, ID unique, name unique, then at least one
 * grid. For edits, IsEditExisting and OriginalSite let an unchanged ID or name skip the uniqueness
 * lookup in SiteEventService.
 */
using System;

using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;

namespace SiteFID_Monitor
{
    public class ValidateSiteJob :HeadlessJob
    {
        private Site m_site;
        private Site m_originalSite; //for Edit : Rename ID purpose
        private bool m_isEditExisting;

        private string m_validationError;

        public Site Site
        {
            get { return m_site; }
            set { m_site = value; }
        }

        public Site OriginalSite
        {
            get { return m_originalSite; }
            set { m_originalSite = value; }
        }

        public bool IsEditExisting
        {
            get { return m_isEditExisting; }
            set { m_isEditExisting = value; }
        }

        public string ValidationError
        {
            get { return m_validationError; }
            set { m_validationError = value; }
        }

        public override void Start()
        {
            // Cleared first so that a rerun does not keep an earlier error.
            m_validationError = string.Empty;

            if (m_site != null)
            {
                if (string.IsNullOrEmpty(m_site.ID))
                {
                    m_validationError = @"MSG.SiteIDRequired";
                }
                else if (string.IsNullOrEmpty(m_site.Name))
                {
                    m_validationError = @"MSG.SiteNameRequired";
                }
                else if (IsDuplicateID())
                {
                    m_validationError = @"MSG.SiteIDDuplicate";
                }
                else if (IsDuplicateName())
                {
                    m_validationError = @"MSG.SiteNameDuplicate";
                }
                else if (m_site.SiteGrids.Count == 0)
                {
                    m_validationError = @"MSG.IntegratedSiteNeedsAtLeastOneGrid";
                }
            }
            else
            {
                // Unlike the other results, this is literal text, not a message key.
                m_validationError = "ERROR. No Site Data.";
            }

            if (string.IsNullOrEmpty(m_validationError)) SetState("Done");
            else SetState("Fail");

        }

        private bool IsDuplicateID()
        {
            bool rv = false;
            bool checkDB = false;

            // When editing, OriginalSite must be set. An ID that differs only in letter case, such
            // as "abc" changed to "ABC", counts as unchanged and is not looked up.
            if (m_isEditExisting)
            {
                if (!m_site.ID.Equals(m_originalSite.ID, StringComparison.InvariantCultureIgnoreCase)) checkDB = true;
            }
            else checkDB = true;

            if (checkDB) rv = SiteEventService.DoesIDExist(m_site.ID);

            return rv;
        }

        private bool IsDuplicateName()
        {
            bool rv = false;
            bool checkDB = false;

            // Same rule as IsDuplicateID, applied to the site name.
            if (m_isEditExisting)
            {
                if (!m_site.Name.Equals(m_originalSite.Name, StringComparison.InvariantCultureIgnoreCase)) checkDB = true;
            }
            else checkDB = true;

            if (checkDB) rv = SiteEventService.DoesNameExist(m_site.Name);

            return rv;
        }
    }
}
