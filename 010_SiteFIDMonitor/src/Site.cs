using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.IO;


namespace SiteFID_Monitor
{
    /// <summary>
    /// Summary description for Site.
    /// </summary>
    ///
    public class Site : ICloneable
    {
        private string m_id;
        private string m_name;
        private bool m_UseIntegrated;
        private int m_instantaneous_WarningLevel1_PPM;
        private int m_instantaneous_WarningLevel2_PPM;
        private int m_instantaneous_ExceedanceLevel_PPM;
        private int m_integrated_ExceedanceLevel_PPM;
        private List<SiteGrid> m_SiteGrids;
        private List<SiteTeam> m_SiteTeams;
        private List<SiteMap> m_SiteMaps;
        private List<SiteGrid> m_FilteredSiteGrids;

        public Site()
        {
            //defaults
            m_instantaneous_WarningLevel1_PPM = 200;
            m_instantaneous_WarningLevel2_PPM = 400;
            m_instantaneous_ExceedanceLevel_PPM = 500;
            m_integrated_ExceedanceLevel_PPM = 25;
            m_SiteMaps = new List<SiteMap>();
            m_SiteGrids = new List<SiteGrid>();
            m_SiteTeams = new List<SiteTeam>();
            m_FilteredSiteGrids = new List<SiteGrid>();
        }

        /// <summary>
        /// Set by every tracked property setter and cleared only by the IsDirty setter or Clone;
        /// not serialized.
        /// </summary>
        private bool m_isDirty;

        private void PropertyChanged()
        {
            m_isDirty = true;
        }

        //Directory where the map files of this site are saved -- created if it does not exist
        public string MapDirectory
        {
            get
            {
                // Site name is used as a folder name as it stands, spaces included. Reading this
                // property creates the folder as a side effect.
                string dirName = SiteMasterData.SiteDataDirectory + Path.DirectorySeparatorChar +
                    this.Name + Path.DirectorySeparatorChar + "Maps" + Path.DirectorySeparatorChar;
                if (!Directory.Exists(dirName))
                    Directory.CreateDirectory(dirName);

                return dirName;
            }
        }

        //simply a folder to store coordinate system calibration files
        public string CoordinateSystemDirectory
        {
            get
            {
                // One folder for all sites, under the program data directory and not the site
                // directory.
                string dirName = SiteMasterData.ProgramDataDirectory + Path.DirectorySeparatorChar + "CoordinateSystems" + Path.DirectorySeparatorChar;
                if (!Directory.Exists(dirName))
                    Directory.CreateDirectory(dirName);

                return dirName;
            }
        }

        [XmlIgnore]
        public bool IsDirty
        {
            get { return m_isDirty; }
            set
            {
                m_isDirty = value;
            }
        }

        public string ID
        {
            get { return m_id; }
            set
            {
                m_id = value;
                PropertyChanged();
            }
        }

        public string Name
        {
            get { return m_name; }
            set
            {
                m_name = value;
                PropertyChanged();
            }
        }

        public bool UseIntegrated
        {
            get
            {
                return this.m_UseIntegrated;
            }
            set
            {
                m_UseIntegrated = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Use IntegratedSites: if this is true -- there must be at least one filtered site grid
        /// </summary>
        [XmlIgnore()]
        public bool HasValidSiteGrids
        {
            get
            {
                if (UseIntegrated)
                {
                    return (FilteredSiteGrids.Count > 0);
                }
                else
                    return true;
            }
            // Setter left empty so XML serialization can write the property without changing
            // anything.
            set
            {
            }
        }

        /// <summary>
        /// Instantaneous WarningLeve1
        /// </summary>
        public int Instantaneous_WarningLevel1_PPM
        {
            get
            {
                return this.m_instantaneous_WarningLevel1_PPM;
            }
            set
            {
                //This is done to make sure that an in valid value placed in this that it does not cause a minimum value in the ID XML field
                if (value == 0 || value == Int32.MinValue)
                    this.m_instantaneous_WarningLevel1_PPM = 0;
                else
                    m_instantaneous_WarningLevel1_PPM = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Instantaneous WarningLevel2
        /// </summary>
        public int Instantaneous_WarningLevel2_PPM
        {
            get
            {
                return this.m_instantaneous_WarningLevel2_PPM;
            }
            set
            {
                //This is done to make sure that an in valid value placed in this that it does not cause a minimum value in the ID XML field
                if (value == 0 || value == Int32.MinValue)
                    this.m_instantaneous_WarningLevel2_PPM = 0;
                else
                    m_instantaneous_WarningLevel2_PPM = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Instantaneous ExceedanceLevel
        /// </summary>
        public int Instantaneous_ExceedanceLevel_PPM
        {
            get
            {
                return this.m_instantaneous_ExceedanceLevel_PPM;
            }
            set
            {
                //This is done to make sure that an in valid value placed in this that it does not cause a minimum value in the ID XML field
                if (value == 0 || value == Int32.MinValue)
                    this.m_instantaneous_ExceedanceLevel_PPM = 0;
                else
                    this.m_instantaneous_ExceedanceLevel_PPM = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Integrated ExceedanceLevel
        /// </summary>
        public int Integrated_ExceedanceLevel_PPM
        {
            get
            {
                return this.m_integrated_ExceedanceLevel_PPM;
            }
            set
            {
                //This is done to make sure that an in valid value placed in this that it does not cause a minimum value in the ID XML field
                if (value == 0 || value == Int32.MinValue)
                    this.m_integrated_ExceedanceLevel_PPM = 0;
                else
                    this.m_integrated_ExceedanceLevel_PPM = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Site Maps
        /// </summary>
        public List<SiteMap> SiteMaps
        {
            get
            {
                return this.m_SiteMaps;
            }
            set
            {
                m_SiteMaps = value;
            }
        }

        /// <summary>
        /// NumberMapLayerAvailable
        /// </summary>
        public int NumberOfMapLayersAvailable
        {
            get
            {
                if (this.SiteMaps == null)
                    return 0;

                return this.SiteMaps.Count;
            }
        }

        /// <summary>
        /// Site Grids
        /// </summary>
        public List<SiteGrid> SiteGrids
        {
            get
            {
                return this.m_SiteGrids;
            }
            set
            {
                this.m_SiteGrids = value;
                // Replacing the grids resets the filter to the same list instance, so
                // FilteredSiteGrids is no longer filtered by team.
                this.m_FilteredSiteGrids = value;
            }
        }

        /// <summary>
        /// The grids of the selected team, or all grids if the 'all' team is selected.
        /// Not persisted.
        ///</summary>
        [XmlIgnore()]
        public List<SiteGrid> FilteredSiteGrids
        {
            get
            {
                return this.m_FilteredSiteGrids;
            }
            set
            {
                this.m_FilteredSiteGrids = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Site Teams
        /// </summary>
        [XmlElement("SiteSections")]
        public List<SiteTeam> SiteTeams
        {
            get
            {
                return this.m_SiteTeams;
            }
            set
            {
                this.m_SiteTeams = value;
            }
        }

        [XmlIgnore()]
        public List<MeasuredAttribute> MeasuredAttributes
        {
            get
            {
                // Not stored per site; reads and writes the global configuration shared by every
                // site.
                return (SiteEventService.SiteMasterData.SiteGlobalConfig.MeasuredAttributes);
            }
            set
            {
                SiteEventService.SiteMasterData.SiteGlobalConfig.MeasuredAttributes = value;
                PropertyChanged();
            }
        }

        public string NameNoSpace
        {
            // Throws when Name is null.
            get { return m_name.Replace(" ", ""); }
        }

        #region ICloneable Members

        /// <summary>
        /// Deep copy of maps, grids and teams. Filtered grids are cloned on their own, so in the
        /// copy they are separate objects from the copied SiteGrids even where they were shared in
        /// the source.
        /// </summary>
        public object Clone()
        {
            Site newSite = null;

            newSite = new Site();
            newSite.ID = this.ID;
            newSite.Instantaneous_ExceedanceLevel_PPM = this.Instantaneous_ExceedanceLevel_PPM;
            newSite.Instantaneous_WarningLevel1_PPM = this.Instantaneous_WarningLevel1_PPM;
            newSite.Instantaneous_WarningLevel2_PPM = this.Instantaneous_WarningLevel2_PPM;
            newSite.Integrated_ExceedanceLevel_PPM = this.Integrated_ExceedanceLevel_PPM;
            newSite.Name = this.Name;
            newSite.ID = this.ID;
            newSite.UseIntegrated = this.UseIntegrated;

            foreach (SiteMap map in this.SiteMaps)
                newSite.SiteMaps.Add((SiteMap)map.Clone());


            foreach (SiteGrid grd in this.SiteGrids)
                newSite.SiteGrids.Add((SiteGrid)grd.Clone());


            foreach (SiteTeam team in this.SiteTeams)
                newSite.SiteTeams.Add((SiteTeam)team.Clone());

            foreach (SiteGrid fgrd in this.FilteredSiteGrids)
                newSite.FilteredSiteGrids.Add((SiteGrid)fgrd.Clone());


            //Copying the values above sets the dirty flag, so clear it for the new copy
            newSite.m_isDirty = false;

            return newSite;
        }

        #endregion
    }
}
