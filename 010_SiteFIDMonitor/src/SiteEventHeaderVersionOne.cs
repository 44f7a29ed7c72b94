/*
 * Describes one monitoring event: the site, the selected grid and team, the reporting period (a
 * year plus a quarter, or a month when Month is non-zero) and the event type. It serializes under
 * the root name SiteEventHeader, and SiteTeam is left out of serialization. Assigning Site picks
 * the first grid's ID and team. SetupDefaultTeamAndGridID, which needs Site set first, then makes
 * sure the site has an "All" team and fills GridID and the site's FilteredSiteGrids. The period,
 * site name, grid ID and event type are combined into display strings and into export and master
 * file names.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Summary description for SiteEventHeaderVersionOne.
    /// </summary>
    [XmlRootAttribute("SiteEventHeader")]
    public class SiteEventHeaderVersionOne
    {
        /// <summary>
        /// Supplies the name and UseIntegrated flag used by every file-name property; while it is
        /// null those properties return null.
        /// </summary>
        private Site m_site;
        private string m_gridID;   //This refers to the collection of grids available that fall within the selection site team
        private int m_year;
        /// <summary>
        /// Quarter 1 to 4; used in names only while m_month is 0.
        /// </summary>
        private int m_quarter;
        /// <summary>
        /// 0 means the event is quarterly; 1 to 12 selects a month, and any other non-zero value
        /// makes the period properties throw when they build a DateTime.
        /// </summary>
        private int m_month;
        /// <summary>
        /// Matched case-insensitively in ExportFileName and IsFollowUp, but used exactly as stored
        /// in MasterFileName.
        /// </summary>
        private string m_eventType;

        private string m_calibrationFileName;
        private string m_backgroundFileName;

        private string m_SelectedMasterDataFileToExport = "";
        private string m_SelectedMasterDataFileExportFormat = "KML";

        private SiteTeam m_SiteTeam;  //This refers to the selected SiteTeam -- It is recorded in the Site Event header so that its information can be recorded in the site grid measured attributes details

        /// <summary>
        /// Starts as an "Init" event for the current year and quarter, with a placeholder team that
        /// SetupDefaultTeamAndGridID treats as not chosen if its ID or Name is null.
        /// </summary>
        public SiteEventHeaderVersionOne()
        {
            m_year = DateTime.Now.Year;
            int thisQuarter = 0;
            DateTime dt = DateTime.Now;
            // Derives the quarter from the current month, e.g. May (5) falls in the 4-6 cases and
            // gives quarter 2.
            switch (dt.Month)
            {
                case 1:
                case 2:
                case 3:
                    thisQuarter = 1;
                    break;
                case 4:
                case 5:
                case 6:
                    thisQuarter = 2;
                    break;
                case 7:
                case 8:
                case 9:
                    thisQuarter = 3;
                    break;
                case 10:
                case 11:
                case 12:
                    thisQuarter = 4;
                    break;


            }
            // m_month is left at 0, so a new header is quarterly until Month is set.
            m_quarter = thisQuarter;
            m_eventType = "Init";
            m_SiteTeam = new SiteTeam();       //there is no site team name, so it will be set to all later

        }

        public Site Site
        {
            get { return m_site; }
            set
            {
                //we don't want to set the value if the pointer is being set to the same pointer -- that will sever the link between the association
                if (!object.ReferenceEquals(m_site, value))
                {
                    m_site = value;
                    // A new site clears the grid ID first, so a null site or a site with no grids
                    // leaves GridID empty; the team is replaced only when a grid exists, otherwise
                    // the previous team stays.
                    m_gridID = string.Empty;

                    if (m_site != null)
                    {
                        if (m_site.SiteGrids.Count > 0)
                        {
                            // Defaults to the first grid and adopts that grid's team, e.g. grids A
                            // (team 2) and B (team 3) give GridID A and team 2.
                            m_gridID = m_site.SiteGrids[0].ID;
                            m_SiteTeam = m_site.SiteGrids[0].SiteTeam;
                        }
                    }
                }
            }
        }



        public string SelectedMasterDataFileToExport
        {
            get { return m_SelectedMasterDataFileToExport; }
            set { m_SelectedMasterDataFileToExport = value; }
        }

        public string SelectedMasterDataFileExportFormat
        {
            get { return m_SelectedMasterDataFileExportFormat; }
            set { m_SelectedMasterDataFileExportFormat = value; }
        }

        /// <summary>
        /// Returns false and logs an 'E' entry if anything throws, including when Site has not been
        /// set; returns true otherwise.
        /// </summary>
        public bool SetupDefaultTeamAndGridID()
        {
            try
            {
                List<SiteGrid> grids = new List<SiteGrid>();

                //we set up a default team and gridID even for an individual grid so that we can modify the logic later easier to convert to a
                //multi-grid system
                SiteTeam theTeam = this.SiteTeam;
                // A team with a null ID or Name counts as unset, and this branch picks a default
                // team for it.
                if (theTeam == null || theTeam.ID == null || theTeam.Name == null)
                {
                    bool exists = false;
                    //the site grid team has not been set, so just set it to the first team with All if one exists or if none exists then use the first selected and set it to All
                    if (this.Site.SiteTeams.Count > 0)
                    {
                        for (int i = 0; i <= this.Site.SiteTeams.Count - 1; i++)
                        {
                            SiteTeam teamrec = this.Site.SiteTeams[i];
                            // Looks for an existing team named "All" in any letter case; a team
                            // with a null Name throws here and ends the method through the catch.
                            if (teamrec.Name.Equals("All", StringComparison.OrdinalIgnoreCase))
                            {
                                exists = true;
                                break;
                            }
                        }

                        if (!exists)
                        {
                            // The new "All" team takes the next free ID from the existing teams
                            // and is inserted at the front so it becomes SiteTeams[0].
                            SiteTeam newteam = new SiteTeam();
                            int nextID = SiteTeam.GetNextID(this.Site.SiteTeams);
                            newteam.ID = nextID.ToString();
                            newteam.Name = "All";
                            this.Site.SiteTeams.Insert(0, newteam);
                        }
                    }
                    else
                    {
                        // With no teams at all, "All" takes ID "1".
                        SiteTeam newteam = new SiteTeam();
                        newteam.ID = "1";
                        newteam.Name = "All";
                        this.Site.SiteTeams.Insert(0, newteam);
                    }



                    //We want to set the site team to this default, but should NOT set the site teams ( we assume these are all default )
                    if (this.Site.SiteTeams.Count > 0)
                        this.SiteTeam = this.Site.SiteTeams[0];   //the 'all' site team will have nothing loaded in it's site grids collection

                    // The team selected just above is SiteTeams[0], which is the existing first
                    // team when "All" already sat further down the list. GridID then takes the
                    // first grid's ID, or keeps its value when there are no grids.
                    // FilteredSiteGrids becomes the same list object as SiteGrids, so later
                    // additions or removals on one show in the other.
                    if (this.Site.SiteGrids.Count > 0)
                        GridID = this.Site.SiteGrids[0].ID;

                    //at this point we want to set the filtered grids to all the grids if a 'all' team has been selected
                    this.Site.FilteredSiteGrids = this.Site.SiteGrids;
                }
                else
                {
                    //we should try and find a gridid for the existing team - based on the search we only choose the first one found
                    foreach (SiteGrid grd in this.Site.SiteGrids)
                    {
                        // Keeps every grid whose team equals the selected one by SiteTeam.Equals.
                        if (grd.SiteTeam.Equals(theTeam))
                            grids.Add(grd);
                    }

                    // Here the filtered list is a new list, so unlike the unset-team branch it
                    // does not share its object with SiteGrids.
                    this.Site.FilteredSiteGrids = grids;

                    if (grids.Count > 0)
                    {
                        // GridID changes only when some grid matches; with no match it keeps
                        // whatever the Site setter or an earlier call left.
                        GridID = grids[0].ID;
                    }

                    //make sure there is an 'all' team record -- even if not used
                    bool exists = false;
                    // Same "All" check as above, but run after filtering, so adding the team
                    // changes neither the selected team, GridID nor the filtered grids.
                    if (this.Site.SiteTeams.Count > 0)
                    {
                        for (int i = 0; i <= this.Site.SiteTeams.Count - 1; i++)
                        {
                            SiteTeam teamrec = this.Site.SiteTeams[i];
                            if (teamrec.Name.Equals("All", StringComparison.OrdinalIgnoreCase))
                            {
                                exists = true;
                                break;
                            }
                        }

                        if (!exists)
                        {
                            SiteTeam newteam = new SiteTeam();
                            int nextID = SiteTeam.GetNextID(this.Site.SiteTeams);
                            newteam.ID = nextID.ToString();
                            newteam.Name = "All";
                            this.Site.SiteTeams.Insert(0, newteam);
                        }
                    }
                    else
                    {
                        SiteTeam newteam = new SiteTeam();
                        newteam.ID = "1";
                        newteam.Name = "All";
                        this.Site.SiteTeams.Insert(0, newteam);
                    }

                }





            }
            catch (Exception sender)
            {
                // Teams already inserted and filtered grids already assigned before the failure
                // are kept; the caller only sees false.
                LoggingService.Log('E', "Error setting up default team and grid id:" + sender.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Not serialized, so a deserialized header carries the constructor's placeholder team
        /// until Site is assigned or SetupDefaultTeamAndGridID runs.
        /// </summary>
        [XmlIgnore]
        public SiteTeam SiteTeam
        {
            get { return this.m_SiteTeam; }
            set
            {
                // Setting the team neither refilters grids nor changes GridID;
                // SetupDefaultTeamAndGridID does that.
                m_SiteTeam = value;
            }
        }


        public string GridID
        {
            get { return m_gridID; }
            set
            {
                m_gridID = value;
            }
        }

        public int Year
        {
            get { return m_year; }
            set { m_year = value; }
        }

        public int Quarter
        {
            get { return m_quarter; }
            set
            {
                m_quarter = value;
            }
        }

        public int Month
        {
            get
            {
                return m_month;
            }
            set
            {
                m_month = value;
            }
        }

        public bool IsMonthly
        {
            get
            {
                // Month 0 means quarterly; any non-zero value, even one outside 1 to 12, counts as
                // monthly.
                if (m_month == 0)
                    return false;
                else
                    return true;
            }
        }

        public string EventType
        {
            get { return m_eventType; }
            set { m_eventType = value; }
        }



        public string CalibrationFileName
        {
            set { m_calibrationFileName = value; }
            get { return m_calibrationFileName; }
        }



        public string BackgroundFileName
        {
            set { m_backgroundFileName = value; }
            get { return m_backgroundFileName; }
        }

        public string QuarterOrMonth
        {
            get
            {
                // Monthly periods give the current culture's abbreviated month name, e.g. month 3
                // gives "Mar" in English; quarterly ones give "Q" plus the quarter, e.g. "Q2".
                if (this.IsMonthly)
                {
                    DateTime dt = new DateTime(m_year, m_month, 1);
                    return dt.ToString("MMM");

                }
                else
                    return "Q" + m_quarter.ToString();
            }
        }

        public string PeriodDisplayString
        {
            get
            {
                // Example: year 2011 with month 3 gives "2011  March", and quarterly 2011 quarter
                // 1 gives "2011  Q-1", both with two spaces after the year.
                if (this.IsMonthly)
                {
                    string mth = null;
                    DateTime dt = new DateTime(m_year, m_month, 1);
                    mth = dt.ToString("MMMM");

                    return m_year.ToString() + "  " + mth;
                    
                }
                else
                    return m_year.ToString() + "  " + "Q" + "-" + m_quarter.ToString();
            }
        }

        public string YearQuarterMonthFileString
        {
            get
            {
                // Underscore-separated form used inside file names, e.g. "2011_March" or
                // "2011_Q1"; the month name depends on the current culture.
                if (this.IsMonthly)
                {
                    string mth = null;
                    DateTime dt = new DateTime(m_year, m_month, 1);
                    mth = dt.ToString("MMMM");

                    return m_year.ToString() + "_" + mth; 
                }
                else
                    return m_year.ToString() + "_" + "Q" + m_quarter.ToString();
            }
        }





        public string ExportFileName
        {
            get
            {
                // MONITOR_SITENAME_GRID_1_2011_Q1_Initial
                // or
                // MONITOR_SITENAME_2011_Q1_Initial
                string fileName = null;

                // Integrated sites include the grid ID, e.g. site "North Field", grid "2", 2011 Q1
                // and event "1-10D" give "MONITOR_NorthField_GRID_2_2011_Q1_10Day_1"; spaces are
                // removed from the site name.
                if (m_site != null)
                {
                    if (m_site.UseIntegrated)
                    {
                        fileName = "MONITOR_" + m_site.Name.Replace(" ", "") +
                            "_GRID_" + m_gridID + "_" + this.YearQuarterMonthFileString;
                    }
                    else
                    {
                        fileName = "MONITOR_" + m_site.Name.Replace(" ", "") + "_" + this.YearQuarterMonthFileString;
                    }

                    // Event types are compared in lower case; a type not listed here adds no
                    // suffix.
                    switch (m_eventType.ToLower())
                    {
                        case "init":
                            fileName += "_Initial";
                            break;
                        case "1-10d":
                            fileName += "_10Day_1";
                            break;
                        case "2-10d":
                            fileName += "_10Day_2";
                            break;
                        case "month":
                            fileName += "_Month";
                            break;
                        case "month10d":
                            fileName += "_MonthPlus10Day";
                            break;
                        // Appends the current time to the minute directly after "_PointCheck", so
                        // the name differs between calls made in different minutes.
                        case "pc": //point check
                            fileName += "_PointCheck" + System.DateTime.Now.ToString("yyyy_MM_dd_HH_mm");
                            break;
                    }
                }

                return fileName;
            }
        }

        public string MasterFileName
        {
            get
            {
                // MASTER_SITENAME_GRID_1_2011_Q1_Init
                // or
                // MASTER_SITENAME_2011_Q1_Init
                string fileName = null;

                // Unlike the export name, the event type is appended exactly as stored, e.g.
                // "Init" gives "MASTER_NorthField_2011_Q1_Init".
                if (m_site != null)
                {
                    if (m_site.UseIntegrated)
                    {
                        fileName = "MASTER_" + m_site.Name.Replace(" ", "") +
                            "_GRID_" + m_gridID + "_" + this.YearQuarterMonthFileString + "_" + m_eventType;
                    }
                    else
                    {
                        fileName = "MASTER_" + m_site.Name.Replace(" ", "") + "_" + this.YearQuarterMonthFileString +
                            "_" + m_eventType;
                    }
                }

                return fileName;
            }
        }


        public string MasterInitialFileName
        {
            get
            {
                // MASTER_SITENAME_GRID_1_2011_Q1_Init
                // or
                // MASTER_SITENAME_2011_Q1_Init
                string fileName = null;

                if (m_site != null)
                {
                    // Always ends in "_Init" whatever the event type, giving the initial event's
                    // master name for the same site, grid and period; for event type "Init" it
                    // equals MasterFileName.
                    if (m_site.UseIntegrated)
                    {
                        fileName = "MASTER_" + m_site.Name.Replace(" ", "") +
                            "_GRID_" + m_gridID + "_" + this.YearQuarterMonthFileString + "_Init";
                    }
                    else
                    {
                        fileName = "MASTER_" + m_site.Name.Replace(" ", "") + "_" + this.YearQuarterMonthFileString +
                            "_Init";
                    }
                }

                return fileName;
            }
        }

        public bool IsFollowUp
        {
            get
            {
                // Only the four ten-day and month follow-up types return true; "init", "pc" and
                // any other value return false.
                switch (m_eventType.ToLower())
                {
                    case "1-10d":
                    case "2-10d":
                    case "month":
                    case "month10d":
                        return true;
                    default:
                        return false;
                        
                }
            }
        }
    }
}
