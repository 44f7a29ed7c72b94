/*
 * Plug-in service that owns the program's site list. It loads the list from sites.xml under the
 * program data directory into a static list, and writes it back after each add, replace or delete.
 * Each save rotates a ".bak" copy, and loading falls back to that copy when it fails. Loading also
 * fills in the two built-in map layers per site and their availability. The constructor loads the
 * list, copies the global config from user settings, and subscribes to login and shutdown events.
 * Members that use s_siteList directly rather than through SiteList expect it to be loaded
 * already, as the constructor does.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.IO;
using Norlanor;
using SiteFID_Monitor;
using Brimeto.LandSurveyMobile.Common;

namespace SiteFID_Monitor
{
    public class SiteEventService : INorlanorPlugIn, IDisposable
    {        
        /// <summary>
        /// Lets ShutDown re-invoke itself on the thread that owns m_contextControl.
        /// </summary>
        private delegate void ShutDownCallBack();
        /// <summary>
        /// Used only for its window handle, which is bound to the constructing thread and is used
        /// to marshal the shutdown call onto that thread.
        /// </summary>
        private Control m_contextControl;
        /// <summary>
        /// Holds the sites.xml document that UpdateLastUser re-reads from disk on each call.
        /// </summary>
        static XmlDocument xmlConfigDocument;

        public SiteEventService()
        {
            InitializeShutdownHook();
            LoadSiteList();
            // The SiteMasterData getter creates an instance on demand, so this check always
            // passes.
            if (SiteMasterData != null)
            {
                if (SiteMasterData.SiteGlobalConfig != null)
                {
                    // The global config from user settings replaces the master config only when
                    // one is already present. An existing but empty MeasuredAttributes list is
                    // given one default entry.
                    SiteMasterData.SiteGlobalConfig = UserSettingsService.Settings.SiteGlobalConfig;
                    if (SiteMasterData.SiteGlobalConfig.MeasuredAttributes != null)
                    {
                        if (SiteMasterData.SiteGlobalConfig.MeasuredAttributes.Count == 0)
                        {
                            SiteMasterData.SiteGlobalConfig.MeasuredAttributes.Add(new MeasuredAttribute());
                        }
                    }
                }
            }
            
            // The handlers are attached per instance, so every constructed service reacts to each
            // login and shutdown event.
            LocalEnvironment.LoginChange += new LocalEnvironment.LoginEventHandler(BrimetoOnlineStorage_LoginChange);
            ShutdownClient.Shutdown += new Brimeto.LandSurveyMobile.Common.ShutdownClient.ShutdownHandler(ShutdownClient_Shutdown);
        }

        private void InitializeShutdownHook()
        {
            this.m_contextControl = new System.Windows.Forms.Control();
            // Reading Handle forces the window handle to be created now, on the constructing
            // thread. InvokeRequired gives a meaningful answer only once a handle exists.
            IntPtr ptr = this.m_contextControl.Handle;
        }

        private void ShutdownClient_Shutdown(ShutdownEventArgs a)
        {
            // The shutdown services are started before the application shutdown is requested.
            ShutdownServices srv = new ShutdownServices();
            srv.Start();
            ShutDown();
        }

        private void ShutDown()
        {

            // When called off the control's thread, ShutDown re-runs itself on that thread through
            // Invoke, which blocks until it is done, and then returns. This way
            // ShutDownApplication runs once, on the owning thread.
            if (m_contextControl.InvokeRequired)
            {
                m_contextControl.Invoke(new ShutDownCallBack(ShutDown));
                return;
            }
            NorlanorCore.Instance.ShutDownApplication();
        }

        /// <summary>
        /// Catches login events and records the newly logged-in user.
        /// </summary>
        private void BrimetoOnlineStorage_LoginChange(UserDetails newUser)
        {
            ProcessLoginChange(newUser);
        }

        private void ProcessLoginChange(UserDetails newUser)
        {
            try
            {
                // Logout events, where IsLoggedIn is false, are ignored.
                if (newUser.IsLoggedIn)
                {
                    LoggingService.Log('I', "New login detected with user:" + newUser.ToString());

                    if (!Directory.Exists(newUser.UserRootDir))
                    {
                        Directory.CreateDirectory(newUser.UserRootDir);
                    }

                    // Both the first and the last operator name are set to the user name.
                    FIDService.OperatorNameFirst = newUser.UserName;
                    FIDService.OperatorNameLast = newUser.UserName;

                    User u = new User(newUser.UserName);
                    // The in-memory config is updated whether or not UpdateLastUser manages to
                    // write the file.
                    SiteMasterData.SiteGlobalConfig.LastUser = u;
                    UpdateLastUser(u);

                    // When a scan and its header are present, the master scan is reloaded by
                    // calling the job's Start directly rather than through a workflow.
                    if (FIDService.CurrentScan != null && FIDService.CurrentScan.SiteEventHeader != null)
                    {
                        LoadMasterScanJob lm = new LoadMasterScanJob();
                        lm.SiteEventHeader = FIDService.CurrentScan.SiteEventHeader;
                        lm.ScanMaster = FIDService.CurrentScan;
                        lm.Start();
                    }

                }
            }
            catch (Exception ex)
            {
                // Any failure, including a null user, is logged with its message only, and the
                // login change is otherwise dropped.
                LoggingService.Log('E', "Encountered exception while trying to process login change:" + ex.Message);
            }
        }

        public static bool UpdateLastUser(User newUser)
        {
            try
            {
                // Returns false without touching the file when the user or either name is missing.
                if (newUser == null || String.IsNullOrEmpty(newUser.NameFirst) || String.IsNullOrEmpty(newUser.NameLast))
                {
                    //value is not valid, don't save!
                    return false;
                }
                // The document is re-read from disk on each call. LoadValidDocument returns null
                // when the file is absent or unreadable, and that also returns false.
                xmlConfigDocument = LoadValidDocument(siteListFileObject);
                if (xmlConfigDocument == null)
                {
                    return false;
                }
                XmlNode documentRoot = xmlConfigDocument.DocumentElement;

                // Looks for SiteGlobalConfig/LastUser as child elements of the root. NameFirst and
                // NameLast are written only if those elements exist, and the file is saved only
                // when LastUser exists.
                string xPath = ("SiteGlobalConfig");
                XmlElement configurationNode = documentRoot.SelectSingleNode(xPath) as XmlElement;
                if (configurationNode != null)
                {
                    xPath = string.Format("LastUser", newUser.NameFirst);
                    XmlElement activeUserNode = configurationNode.SelectSingleNode(xPath) as XmlElement;
                    if (activeUserNode != null)
                    {
                        XmlElement firstName = activeUserNode.SelectSingleNode("NameFirst") as XmlElement;
                        if (firstName != null)
                        {
                            firstName.InnerText = newUser.NameFirst;
                        }
                        XmlElement lastName = activeUserNode.SelectSingleNode("NameLast") as XmlElement;
                        if (lastName != null)
                        {
                            lastName.InnerText = newUser.NameLast;
                        }

                        // Writes the whole document back to the same sites.xml path that
                        // LoadSiteList and SaveSiteList use.
                        xmlConfigDocument.Save(siteListFileObject.FullName);
                        return true;
                    }                    
                }
            }
            catch (Exception ex)
            {
                LoggingService.Log('E', "Exception caused when trying to update the last user:" + ex.Message);
            }
            return false;
        }

        private static XmlDocument LoadValidDocument(FileInfo file)
        {
            if (!file.Exists) return null;
            try
            {
                // XmlDocument.Load throws on malformed XML; that exception is logged and turned
                // into a null return.
                var r = XmlReader.Create(file.FullName);
                var doc = new XmlDocument();
                doc.Load(r);
                r.Close();
                return doc;
            }
            catch(Exception ex)
            {
                LoggingService.Log('E', "Error loading file:" + ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Built once when the type is first used: "&lt;program data dir&gt;/sites.xml". Evaluating
        /// SitesMasterFileDirectory at that point also creates the directory if it is missing.
        /// </summary>
        public static FileInfo siteListFileObject = new FileInfo(string.Concat(SitesMasterFileDirectory, Path.DirectorySeparatorChar) + "sites.xml");
        /// <summary>
        /// Declared as object but always returns a string path, so callers cast it or call
        /// ToString. Every read creates the directory if it is missing.
        /// </summary>
        public static object SitesMasterFileDirectory 
        {
            get
            {
                string siteListMasterDirectoryPath = null;
                siteListMasterDirectoryPath = SiteFID_Monitor.SiteMasterData.ProgramDataDirectory;

                if (!Directory.Exists(siteListMasterDirectoryPath))
                {
                    Directory.CreateDirectory(siteListMasterDirectoryPath);
                }
                return siteListMasterDirectoryPath;
            }
        }

        /// <summary>
        /// Null until LoadSiteList runs; the SiteList getter loads it lazily on first read.
        /// </summary>
        private static List<Site> s_siteList;
        public static List<Site> SiteList
        {
            get
            {
                if (s_siteList == null)
                {
                    LoadSiteList();
                }

                return s_siteList;
            }
        }

        private static SiteMasterData m_SiteMasterData;
        /// <summary>
        /// Never returns null: on first read, or after null is assigned, the getter creates an
        /// empty SiteMasterData.
        /// </summary>
        public static SiteMasterData SiteMasterData
        {
            get
            {
                if (m_SiteMasterData == null)
                {
                    m_SiteMasterData = new SiteMasterData();
                }
                return m_SiteMasterData;
            }

            set { m_SiteMasterData = value; }
        }

        /// <summary>
        /// Loads the site list from the appropriate directory.  
        /// </summary>
        public static void LoadSiteList()
        {
            // Builds the same path as siteListFileObject.
            string siteListFilePath = (string)SitesMasterFileDirectory + Path.DirectorySeparatorChar + "sites.xml";

            try
            {
                // A missing file gives an empty list, not an error.
                if (File.Exists(siteListFilePath))
                {
                    FileStream fsRead = null;
                    XmlSerializer xmlRead = null;

                    fsRead = new FileStream(siteListFilePath, FileMode.Open, FileAccess.Read);
                    xmlRead = new XmlSerializer(typeof(List<Site>));

                    // The stream is closed even when deserialisation fails.
                    try
                    {
                        s_siteList = (List<Site>)xmlRead.Deserialize(fsRead);
                    }
                    finally
                    {
                        fsRead.Close();
                    }

                    fsRead = null;
                    xmlRead = null;

                    // Availability is computed only for a list read on this first attempt. Every
                    // outcome of the load still reaches InitializeMapLayers.
                    InitializeMapAvailability();
                }
                else
                {
                    s_siteList = new List<Site>();
                }
            }
            catch (Exception ex)
            {
                // Recovery shows a blocking message box first. The bad file is then renamed to
                // ".corrupt.bak", replacing any older one, and the ".bak" from the last save is
                // moved into place and loaded. If that load also fails, or there is no backup, the
                // list starts empty.
                MessageBox.Show("The Site list file was in an unexpected format. Attempting to load last backed up version of the Site list");
                LoggingService.Log('E', "Site list file was in an unexpected format. Attempting to load last backed up version of the Site list: Error is :" + ex.Message);
                if (File.Exists(siteListFilePath))
                {
                    if (File.Exists(siteListFilePath + ".corrupt.bak"))
                    {
                        File.Delete(siteListFilePath + ".corrupt.bak");
                    }
                    File.Move(siteListFilePath, siteListFilePath + ".corrupt.bak");
                }

                if (File.Exists(siteListFilePath + ".bak"))
                {
                    // The backup is moved rather than copied, so no ".bak" remains until the next
                    // save.
                    File.Move(siteListFilePath + ".bak", siteListFilePath);
                }

                if (File.Exists(siteListFilePath))
                {
                    try
                    {
                        FileStream fsRead = null;
                        XmlSerializer xmlRead = null;

                        fsRead = new FileStream(siteListFilePath, FileMode.Open, FileAccess.Read);
                        xmlRead = new XmlSerializer(typeof(List<Site>));

                        try
                        {
                            s_siteList = (List<Site>)xmlRead.Deserialize(fsRead);
                        }
                        finally
                        {
                            fsRead.Close();
                        }

                        fsRead = null;
                        xmlRead = null;
                    }
                    catch (Exception)
                    {
                        s_siteList = new List<Site>();
                    }
                }
                else
                {
                    s_siteList = new List<Site>();
                }
            }

            InitializeMapLayers();
        }

        private static void InitializeMapLayers()
        {
            // For each site, makes sure the built-in layers exist: SystemID 0 (measurements) is
            // inserted at index 0 and SystemID 1 (GPS track) at index 1. Their names come from
            // NameNoSpace; for "Field1" they are "Field1_Points.Job" and "Field1_Path.Job". Layers
            // that already carry those IDs are left where they are.
            Site currentSite = null;
            // Go through each site in the list.
            foreach (Site s in s_siteList)
            {
                currentSite = s;
                SiteMap currentMap = null;
                bool measurementsPresent = false;
                bool pathPresent = false;

                // Look through the map layers it references, checking if one of the layers represents
                // measurement data and another represents the GPS track.  Note whether we found either.
                foreach (SiteMap m1 in currentSite.SiteMaps)
                {
                    currentMap = m1;
                    if (currentMap.SystemID == 0)
                    {
                        measurementsPresent = true;
                    }
                    else if (currentMap.SystemID == 1)
                    {
                        pathPresent = true;
                    }
                }
                // If the measurements layer (SystemID=0) is not present, create
                // and add it.
                if (measurementsPresent == false)
                {
                    currentMap = new SiteMap();
                    currentMap.SystemID = 0;
                    currentMap.Description = "Measurements";
                    currentMap.IsAvailable = true;
                    currentMap.IsActive = true;
                    currentMap.FileName = currentSite.NameNoSpace + "_Points.Job";
                    currentMap.MinView = 1;
                    currentMap.MaxView = 10000.0;
                    currentSite.SiteMaps.Insert(0, currentMap);
                }
                // If the GPS track layer (SystemID=1) is not present, create
                // and add it.
                if (pathPresent == false)
                {
                    currentMap = new SiteMap();
                    currentMap.SystemID = 1;
                    currentMap.Description = "GPS Track";
                    currentMap.IsAvailable = true;
                    currentMap.IsActive = true;
                    currentMap.FileName = currentSite.NameNoSpace + "_Path.Job";
                    currentMap.MinView = 1;
                    currentMap.MaxView = 10000.0;
                    // Index 1 is always in range here, because the list already holds the
                    // measurements layer, either found or just inserted.
                    currentSite.SiteMaps.Insert(1, currentMap);
                }
            }
        }

        public int NumberOfMasterDataFilesAvailable
        {
            get
            {
                // Rescans the master folder on every read.
                return AvailableMasterDataFileNamesFromMapFolder.Count;
            }
        }
        public static List<Comment> AvailableMasterDataFileNamesFromMapFolder
        {
            get
            {
                List<Comment> foundJobNames = new List<Comment>(0);
                string masterFileFolder = IntegratedScan.MasterFileDirectory.ToString();
                if (Directory.Exists(masterFileFolder))
                {
                    string[] foundJobsPaths = Directory.GetFiles(masterFileFolder, "*.exml");
                    try
                    {
                        if (foundJobsPaths.Length > 0)
                        {
                            foreach (string path in foundJobsPaths)
                            {
                                // A DirectoryInfo over a file path is used only for its Name, the
                                // last path segment with its extension, such as "scan1.exml".
                                DirectoryInfo fileNameFolder = new DirectoryInfo(path);
                                foundJobNames.Add(new Comment(fileNameFolder.Name));
                            }
                        }
                    }
                    catch (Exception) { }
                }
                return foundJobNames;
            }
        }

        public static string GetFirstAvailableMasterDataFileNameFolder
        {
            get
            {
                string retValue = "";
                string masterFileFolder = IntegratedScan.MasterFileDirectory.ToString();
                if (Directory.Exists(masterFileFolder))
                {
                    string[] foundJobsPaths = Directory.GetFiles(masterFileFolder, "*.exml");
                    try
                    {
                        if (foundJobsPaths.Length > 0)
                        {
                            // Takes the first path that GetFiles returns; that order is not
                            // guaranteed to be sorted. Returns an empty string when the folder is
                            // missing or has no ".exml" file.
                            DirectoryInfo fileNameFolder = new DirectoryInfo(foundJobsPaths[0]);
                            retValue = fileNameFolder.Name;
                        }
                    }
                    catch (Exception) { }
                }
                return retValue;
            }
        }
        public static List<Comment> AvailableSiteNamesFromMapFolder
        {
            get
            {
                List<Comment> foundSiteNames = new List<Comment>(0);
                string siteFolder = SiteFID_Monitor.SiteMasterData.SiteDataDirectory;
                if (Directory.Exists(siteFolder))
                {
                    // Every immediate subfolder of the site data directory counts as a site name,
                    // whether or not that site is in the site list.
                    string[] foundSitesPaths = Directory.GetDirectories(siteFolder);
                    try
                    {
                        if (foundSitesPaths.Length > 0)
                        {
                            foreach (string path in foundSitesPaths)
                            {
                                DirectoryInfo siteNameFolder = new DirectoryInfo(path);
                                foundSiteNames.Add(new Comment(siteNameFolder.Name));
                            }
                        }
                    }
                    catch (Exception) { }
                }
                return foundSiteNames;
            }
        }

        public int NumberOfSiteFoldersAvailable
        {
            get
            {
                return AvailableSiteNamesFromMapFolder.Count;
            }
        }

        /// <summary>
        /// Saves the site list.
        /// </summary>
        private static void SaveSiteList()
        {
            AnimatedWaitCursor cw = null;
            try
            {
                try
                {
                    // The wait cursor is optional: a failure to create it is logged and the save
                    // goes on.
                    cw = new AnimatedWaitCursor();
                }
                catch (Exception ex)
                {
                    LoggingService.Log('E', "Error populating coord list:" + ex.Message);
                }

                if (s_siteList != null)
                {
                    StreamWriter writeStream = null;
                    XmlSerializer xmlWrite = null;
                    XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                    // Mapping the empty prefix to the empty namespace stops the serializer from
                    // writing its default xsi and xsd declarations on the root.
                    ns.Add("", "");
                    string siteListFilePath = null;
                    siteListFilePath = SitesMasterFileDirectory.ToString() + Path.DirectorySeparatorChar + "sites.xml";

                    // The current file becomes ".bak", replacing the older backup; this is the
                    // copy LoadSiteList falls back to. If the write then fails, ".bak" still holds
                    // the previous list.
                    if (File.Exists(siteListFilePath))
                    {
                        if (File.Exists(siteListFilePath + ".bak"))
                        {
                            File.Delete(siteListFilePath + ".bak");
                        }
                        File.Move(siteListFilePath, siteListFilePath + ".bak");
                    }

                    writeStream = new StreamWriter(siteListFilePath, false);
                    xmlWrite = new XmlSerializer(typeof(List<Site>));

                    xmlWrite.Serialize(writeStream, s_siteList, ns);
                    writeStream.Close();
                    writeStream = null;
                    xmlWrite = null;
                }
            }
            catch (Exception ex)
            {
                if (cw != null)
                {
                    cw.Dispose();
                }
                LoggingService.Log('E', "Error trying to save site list:" + ex.Message);
                // A failure is logged and shown in a message box but not rethrown, so callers
                // cannot tell that the save failed.
                MessageBox.Show("Error trying to save site list:" + ex.Message);
            }

            if (cw != null)
            {
                cw.Dispose();
            }
        }

        private static void InitializeMapAvailability()
        {
            foreach (Site s in s_siteList)
            {
                foreach (SiteMap m in s.SiteMaps)
                {
                    // Layers with a SystemID of 0 or above are always available. Others, such as
                    // the default -1, are available only if a file exists at MapDirectory +
                    // FileName. The two are joined with no separator in between, so MapDirectory
                    // itself must end with one.
                    if (m.SystemID >= 0)
                    {
                        m.IsAvailable = true;
                    }
                    else
                    {
                        m.IsAvailable = File.Exists(s.MapDirectory + m.FileName);
                    }
                }
            }
        }

        /// <summary>
        /// Creates a default site object with the next available ID. 
        /// </summary>
        /// <returns>Initialized Site</returns>
        public static Site CreateSite()
        {
            Site s = new Site();
            // The new ID is one more than the largest numeric ID in the list, and non-numeric IDs
            // are skipped: IDs "3", "7" and "A" give "8". The site is not added to the list here;
            // AddSite does that.
            s.ID = GetNextID().ToString();

            // Add default team
            SiteTeam team = new SiteTeam();
            // Every new site starts with team "1", named "All", at index 0.
            team.ID = "1";
            team.Name = "All";
            s.SiteTeams.Insert(0, team);

            return s;
        }

        /// <summary>
        /// Adds a site to the list.
        /// </summary>
        public static void AddSite(Site s)
        {
            // Availability and built-in layers are filled in for all sites before the save, so the
            // written file includes the new site's built-in layers. The site's map folder is
            // created after the save.
            s_siteList.Add(s);
            InitializeMapAvailability();
            InitializeMapLayers();
            SaveSiteList();
            AddSiteMapDirectory(s);
        }
        public static void AddSiteMapDirectory(Site s)
        {
            // Builds <SiteDataDirectory>/<site name>/Maps, using Name rather than NameNoSpace.
            string siteMapPath = SiteMasterData.SiteDataDirectory + Path.DirectorySeparatorChar + s.Name + Path.DirectorySeparatorChar + "Maps";

            if (!Directory.Exists(siteMapPath))
            {
                Directory.CreateDirectory(siteMapPath);
            }
        }

        public static void ReplaceSiteIfExists(Site targetSite)
        {
            int index;
            foreach (Site s in s_siteList)
            {
                // Matches by ID, ignoring case in the current culture. The break follows the
                // replacement at once, so the foreach never steps on after the list has changed.
                // Unlike ReplaceSite, this does not recompute layers or availability. With no
                // match, nothing is saved.
                if (s.ID.Equals(targetSite.ID, StringComparison.CurrentCultureIgnoreCase))
                {
                    index = s_siteList.IndexOf(s);
                    s_siteList.Remove(s);
                    s_siteList.Insert(index, targetSite);
                    SaveSiteList();
                    break;
                }
            }
        }

        /// <summary>
        /// Replaces a site at a given index.
        /// </summary>
        public static void ReplaceSite(Site originalSite, Site newSite)
        {
            // Looks the site up through the list's Equals-based search. The new site takes the old
            // one's index, and layers and availability are recomputed for all sites before the
            // save.
            if (s_siteList.Contains(originalSite))
            {
                int index = 0;

                index = s_siteList.IndexOf(originalSite);
                s_siteList.Remove(originalSite);
                s_siteList.Insert(index, newSite);
                InitializeMapAvailability();
                InitializeMapLayers();
                SaveSiteList();
            }
        }

        /// <summary>
        /// Deletes a given site.
        /// </summary>
        public static void DeleteSite(Site s)
        {
            // Saves only when the site was in the list. The site's folder on disk is left in
            // place.
            if (s_siteList.Contains(s))
            {
                s_siteList.Remove(s);
                SaveSiteList();
            }
        }

        /// <summary>
        /// Determines if ID == ID.
        /// </summary>
        public static bool DoesIDExist(string ID)
        {
            bool retValue = false;
            foreach (Site site in s_siteList)
            {
                // Compares with InvariantCultureIgnoreCase, while ReplaceSiteIfExists uses
                // CurrentCultureIgnoreCase.
                if (site.ID.Equals(ID, StringComparison.InvariantCultureIgnoreCase))
                {
                    retValue = true;
                    break;
                }
            }

            return retValue;
        }

        /// <summary>
        /// Determines if Name == Name.
        /// </summary>
        public static bool DoesNameExist(string Name)
        {
            bool retValue = false;
            foreach (Site site in s_siteList)
            {
                if (site.Name.Equals(Name, StringComparison.InvariantCultureIgnoreCase))
                {
                    retValue = true;
                    break;
                }
            }

            return retValue;
        }

        public static bool IsNumeric(string stringToTest)
        {
            try
            {
                // int.Parse accepts surrounding white space and a leading sign, so " 5" and "-2"
                // count as numeric. Null, non-digit and out-of-range strings return false.
                int.Parse(stringToTest);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Gets the next available ID
        /// </summary>
        /// <returns>Next available ID</returns>
        private static int GetNextID()
        {
            int maxID = 0;

            maxID = 0;
            int temp;
            foreach (Site site in s_siteList)
            {
                if (IsNumeric(site.ID))
                {
                    try
                    {
                        temp = 0;
                        // Negative IDs never raise maxID above 0. If every ID is negative or
                        // non-numeric, the next ID is 1.
                        temp = Convert.ToInt32(site.ID);
                        if (temp > maxID)
                        {
                            maxID = temp;
                        }
                    }
                    catch (Exception) { }
                }
            }

            return maxID + 1;
        }


        #region INorlanorPlugIn Members

        /// <summary>
        /// The plug-in hooks all report success without doing any work; the service is set up in
        /// its constructor.
        /// </summary>
        public bool ConfigurePlugIn()
        {
            return true;
        }

        public string PlugInKey
        {
            get;
            set;
        }

        public bool StartPlugIn()
        {
            return true;
        }

        public bool StopPlugIn()
        {
            return true;
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
           // Nothing to do at this point
        }

        #endregion
    }
}
