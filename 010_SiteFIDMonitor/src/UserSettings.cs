using System;
using System.Collections.Generic;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Stores the users settings as mapped from the settings screen
    /// </summary>
    public class UserSettings : ICloneable
    {
        #region Private Members
        /// <summary>
        /// Set by every setter that routes through PropertyChanged. Cleared only by assigning
        /// IsDirty, so the caller that saves the file must reset it.
        /// </summary>
        private bool m_isDirty;
        private bool m_IsLicenceVerified;

        /// <summary>
        /// The site, team and last-used text fields start empty rather than null, so they can be
        /// compared and shown before any value is loaded.
        /// </summary>
        private string m_LastUser = "";

        private string m_LastUsedSiteID = "";
        private string m_LastUsedSiteName = "";
        private string m_LastUsedTeamName = "";
        private string m_LastUsedSiteEvent = "";
        private string m_LastUsedSiteTeam = "";
        private string m_LastUsedSiteGrid = "";
        /// <summary>
        /// The Bluetooth fields get no initialiser here; the constructor sets each one to
        /// string.Empty.
        /// </summary>
        private string m_sensorBTAddress;
        private string m_sensorBTName;
        private string m_LastUsedSiteFIDSensorBTAddress;
        private string m_LastUsedSiteFIDSensorBTName;
        private string m_LastUsedTVASensorBTAddress;
        private string m_LastUsedTVASensorBTName; 
        private string m_LastUsedTVA2020SensorBTAddress;
        private string m_LastUsedTVA2020SensorBTName; 
        private string m_LastUsedIRwinSensorBTAddress;
        private string m_LastUsedIRwinSensorBTName; 
        private string m_sensorBTNameFilter;
        private int m_integated_SampleRate_Seconds;
        private int m_instantaneous_SampleRate_Seconds;
        private int m_background_SampleRate_Seconds;
        private int m_responseTime_Threshold_Seconds;
        private double m_accuracyLevel_Pct;
        private double m_calibrationPrecision_Threshold_Pct;
        private int m_FlameOutCode;
        /// <summary>
        /// Also assigned 12 in the constructor, so both places must change together.
        /// </summary>
        private int m_Map_ZoomLevel = 12;
        private int m_SiteFIDFlameOutCode;
        private int m_TVAFlameOutCode;
        private int m_TVA2020FlameOutCode;
        private int m_IRwinFlameOutCode;

        private string m_SelectedWDA = "";
        private string m_SelectedWDACommPort = "";
        private string m_SelectedTVACommPort = "";
        private string m_SensorDeviceName = "";

        private bool m_playAudio;
        private bool m_playAudioWarn1;
        private bool m_playAudioWarn2;
        private bool m_playAudioExceedance;
        private string m_audioFileWarn1;
        private string m_audioFileWarn2;
        private string m_audioFileExceedance;
        private int m_BackgroundFileOutOfDateHours_Warn;
        private int m_AutoSaveInterval;
        private int m_CalibrationFileOutOfDateHours_Warn;
        private bool m_UseHighBackground = false;
        private List<Comment> m_Comments;
        private bool m_Integrated_UseAveragedIntegratedReadings;
        private string m_LicenseKey = "";

        private SiteGlobalConfig m_SiteGlobalConfig;

        /// <summary>
        /// Holds the SSF file location. SSFileName reads and writes it, so replacing
        /// DefaultGNSSContact also changes SSFileName.
        /// </summary>
        private GNSSContact m_GNSSContact = new GNSSContact();
        private bool m_OperateInDebugMode;

        private PeriodObject m_PeriodObject;
        #endregion

        #region Constructor

        /// <summary>
        /// Default constructor
        /// </summary>
        public UserSettings()
        {
            // Defaults for a new profile. Loaded values are later assigned through the property
            // setters, which replace zero values.
            m_integated_SampleRate_Seconds = 5;
            m_instantaneous_SampleRate_Seconds = 5;
            m_background_SampleRate_Seconds = 60;
            m_responseTime_Threshold_Seconds = 15;
            // Stored as a fraction. 0.95 is shown as 95 by AccuracyLevel_Pct_Display.
            m_accuracyLevel_Pct = 0.95;
            m_calibrationPrecision_Threshold_Pct = 0.03;
            // Not what FlameOutCode returns; the getter picks a per-device code from
            // SensorDeviceName.
            m_FlameOutCode = -100;

            //TVA defaults
            m_TVAFlameOutCode = -999;

            //SITEFID defaults
            m_SiteFIDFlameOutCode = -100;


            //TVA2020 defaults
            m_TVA2020FlameOutCode = -99; 
            
            //IRwin defaults
            m_IRwinFlameOutCode = -99;


            m_sensorBTAddress = string.Empty;
            m_sensorBTName = string.Empty;

            m_LastUsedSiteFIDSensorBTName = string.Empty; 
            m_LastUsedSiteFIDSensorBTAddress = string.Empty; 

            m_LastUsedTVASensorBTName = string.Empty;
            m_LastUsedTVASensorBTAddress = string.Empty;

            m_LastUsedTVA2020SensorBTName = string.Empty;
            m_LastUsedTVA2020SensorBTAddress = string.Empty;

            m_LastUsedIRwinSensorBTName = string.Empty;
            m_LastUsedIRwinSensorBTAddress = string.Empty;

            

            // Trailing asterisk used as a wildcard on device names during discovery.
            m_sensorBTNameFilter = "ESD200*";

            m_playAudio = true;
            m_playAudioExceedance = true;
            m_playAudioWarn1 = true;
            m_playAudioWarn2 = true;

            m_audioFileWarn1 = "warn1.wav";
            m_audioFileWarn2 = "warn2.wav";
            m_audioFileExceedance = "siren.wav";
            m_BackgroundFileOutOfDateHours_Warn = 4;
            m_CalibrationFileOutOfDateHours_Warn = 8;
            m_AutoSaveInterval = 15; // 15 minutes
            m_UseHighBackground = false;
            // Goes through the property, but it is the plain field assignment, because the setter
            // does not mark the settings dirty.
            Comments = new List<Comment>();
            m_Integrated_UseAveragedIntegratedReadings = true;
            //To avoid the errors that appear when m_SiteGlobalConfig = null
            m_SiteGlobalConfig = new SiteGlobalConfig();
            m_Map_ZoomLevel = 12;
            m_SelectedWDA = "WDA 2000 Basic";
            m_SelectedWDACommPort = "COM1";
            m_SelectedTVACommPort = "COM1";
            m_SensorDeviceName = "SiteFID";
            // New settings start in debug mode and with the licence unverified, until loaded
            // values overwrite them.
            m_OperateInDebugMode = true;
            m_IsLicenceVerified = false;
            // Year, Period and PeriodType dereference this object, so it must exist before any of
            // them is read.
            PeriodObject = new PeriodObject();
        }

         #endregion

            #region Properties

        /// <summary>
        /// Property change methods marks settings as dirty (need to save to file).
        /// </summary>
        private void PropertyChanged()
        {
            // Only some setters call this. The audio, last-used site, port, device name and zoom
            // setters do not, so changing them alone does not flag a save.
            m_isDirty = true;
        }

        /// <summary>
        /// Is the settings values dirty (Need to save settings to file).
        /// </summary>
        public bool IsDirty
        {
            get { return m_isDirty; }
            set { m_isDirty = value;}
        }
        
        /// <summary>
        /// Integrated SampleRate in seconds used for procedures
        /// </summary>
        public int Integrated_SampleRate_Seconds
        {
            get { return m_integated_SampleRate_Seconds; }
            set
			{
				// Zero and Int32.MinValue become 1 second. Any other value, including a negative
				// one, is stored unchanged.
				if (value == 0 || value == Int32.MinValue)
				{
					m_integated_SampleRate_Seconds=1;
				}
				else
				{
					m_integated_SampleRate_Seconds = value;
				}
				PropertyChanged();
			}
        }
        
        /// <summary>
        /// Instantaneous SampleRate in seconds used for procedures
        /// </summary>
        public int Instantaneous_SampleRate_Seconds
        {
            get { return m_instantaneous_SampleRate_Seconds; }
            // No guard here, unlike the other sample rates, so zero is stored as given.
            set { m_instantaneous_SampleRate_Seconds = value; PropertyChanged(); }
        }

        /// <summary>
        /// Background SampleRate in seconds used for procedures
        /// </summary>
        public int Background_SampleRate_Seconds
        {
            get { return m_background_SampleRate_Seconds; }
            set
			{
				// Zero or Int32.MinValue falls back to 1 second, not to the 60 second default.
				if (value == 0 || value == Int32.MinValue)
				{
					m_background_SampleRate_Seconds = 1;
				}
				else
				{
					m_background_SampleRate_Seconds = value;
				};
				PropertyChanged();
			}
        }

        /// <summary>
        /// Response Time Threshold in seconds used for procedures
        /// </summary>
        public int ResponseTime_Threshold_Seconds
        {
            get { return m_responseTime_Threshold_Seconds; }
            set
			{
				// Zero or Int32.MinValue becomes 1 second. Negative values pass through.
				if (value == 0 || value == Int32.MinValue)
				{
					m_responseTime_Threshold_Seconds = 1;
				}
				else
				{
					m_responseTime_Threshold_Seconds = value;
				}
				PropertyChanged();
			}
        }

        /// <summary>
        /// Accuracy level is a decimal value (e.g. 0.951) and converted to a percentage
        /// for the display.
        /// </summary>
        public double AccuracyLevel_Pct
        {
            get { return m_accuracyLevel_Pct; }
            set
			{
				// An exact zero or Double.MinValue becomes 0.01, that is 1% on the display.
				if (value == 0.00 || value == Double.MinValue)
				{
					m_accuracyLevel_Pct = 0.01;
				}
				else
				{
					m_accuracyLevel_Pct = value;
				}
				PropertyChanged();
			}
        }

        /// <summary>
        /// Returns the Acccuracy Level as a percentage with a decimal place
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public double AccuracyLevel_Pct_Display
        {
            // Fraction to percent, e.g. 0.95 gives 95.0. The value is not rounded despite the
            // summary.
            get { return this.AccuracyLevel_Pct * 100.0; }
            set
            {
                // A display value of 0 maps to 0.01, i.e. 1%, not 0.01%.
                if (value == 0.00 || value == Double.MinValue)
                {
                    AccuracyLevel_Pct = 0.01;
                }
                else
                {
                    // Percent back to fraction, e.g. 95 gives 0.95. The property setter then
                    // applies its own zero check.
                    AccuracyLevel_Pct = value / 100.0;
                }
                // Redundant with the call made inside AccuracyLevel_Pct, but harmless because it
                // only sets the flag.
                PropertyChanged();
            }
        }

        /// <summary>
        /// CalibrationPrecision is a decimal value (e.g. 0.21) and converted to a percentage for 
        /// the display 
        /// </summary>
        public double CalibrationPrecision_Threshold_Pct
        {
            get { return m_calibrationPrecision_Threshold_Pct; }
            set
			{
				// An exact zero or Double.MinValue becomes 0.01, shown as 1.0 on the display.
				if (value == 0.000 || value == Double.MinValue)
				{
					m_calibrationPrecision_Threshold_Pct = 0.01;
				}
				else
				{
					m_calibrationPrecision_Threshold_Pct = value;
				}
				PropertyChanged();
			}
        }

        /// <summary>
        /// Returns the CalibrationPrecision_Threshold_Pct as a percentage with a single decimal place
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public double CalibrationPrecision_Threshold_Pct_Display
        {
            // Fraction to percent, e.g. the default 0.03 gives 3.0.
            get { return this.CalibrationPrecision_Threshold_Pct * 100.0; }
            set
            {
                if (value == 0.000 || value == Double.MinValue)
                {
                    CalibrationPrecision_Threshold_Pct = 0.01;
                }
                else
                {
                    // Percent to fraction, e.g. 3 gives 0.03.
                    CalibrationPrecision_Threshold_Pct = value / 100.0;
                }
                PropertyChanged();
            }
        }

        /// <summary>
        /// Instrument flame out level (i.e. -100)
        /// </summary>
        public int FlameOutCode
        {
            get
            {
                // The string match is exact and case-sensitive. The names must equal those
                // assigned to SensorDeviceName elsewhere.
                if (SensorDeviceName == "SiteFID")
                {
                    return m_SiteFIDFlameOutCode;
                }
                else if (SensorDeviceName == "TVA1000")
                {
                    return m_TVAFlameOutCode;
                }
                else if (SensorDeviceName == "TVA2020")
                {
                    return m_TVA2020FlameOutCode;
                }
                else if (SensorDeviceName == "IRwin")
                {
                    //Set TVA2020FlameOut for IRwin because it was never changed on TVA2020!
                    return m_TVA2020FlameOutCode;
                }
                else
                {
                    // An unknown or empty device name yields 0.
                    return 0;
                }
                

            }
            // Stores into m_FlameOutCode, which the getter never reads. Setting this does not
            // change the returned value.
            set { m_FlameOutCode = value; PropertyChanged(); }
        }

        public int SiteFIDFlameOutCode
        {
            get { return m_SiteFIDFlameOutCode; }
            set { m_SiteFIDFlameOutCode = value; PropertyChanged(); }
        }

        public int TVAFlameOutCode
        {
            get { return m_TVAFlameOutCode; }
            set { m_TVAFlameOutCode = value; PropertyChanged(); }
        }


        /// <summary>
        /// Gets the last saved/used Bluetooth device address.
        /// </summary>
        public string SensorBTAddress
        {
            get { return m_sensorBTAddress; }
            set { m_sensorBTAddress = value; PropertyChanged(); }

        }


        //Deprecated do not use
        /// <summary>
        /// Gets the last saved/used Bluetooth device name.  Deprecated do not use
        /// </summary>
        public string SensorBTName
        {
            get { return m_sensorBTName; }
            set { m_sensorBTName = value; PropertyChanged(); }
        }

        /// <summary>
        /// Gets the last saved/used Bluetooth device address.
        /// </summary>
        public string LastUsedSiteFIDSensorBTAddress
        {
            get { return m_LastUsedSiteFIDSensorBTAddress; }
            // Setting the address also overwrites the stored name with the address. The name must
            // be assigned after the address if it is to differ.
            set { m_LastUsedSiteFIDSensorBTAddress = value; m_LastUsedSiteFIDSensorBTName = value; PropertyChanged(); }

        }

        /// <summary>
        /// Gets the last saved/used Bluetooth device name.
        /// </summary>
        public string LastUsedSiteFIDSensorBTName
        {
            get { return m_LastUsedSiteFIDSensorBTName; }
            set { m_LastUsedSiteFIDSensorBTName = value; PropertyChanged(); }
        }




        /// <summary>
        /// Gets the last saved/used Bluetooth device address.
        /// </summary>
        public string LastUsedTVASensorBTAddress
        {
            get { return m_LastUsedTVASensorBTAddress; }
            set { m_LastUsedTVASensorBTAddress = value; PropertyChanged(); }

        }

        /// <summary>
        /// Gets the last saved/used Bluetooth device name.
        /// </summary>
        public string LastUsedTVASensorBTName
        {
            get { return m_LastUsedTVASensorBTName; }
            set { m_LastUsedTVASensorBTName = value; PropertyChanged(); }
        }


        /// <summary>
        /// Gets the last saved/used Bluetooth device address.
        /// </summary>
        public string LastUsedTVA2020SensorBTAddress
        {
            get { return m_LastUsedTVA2020SensorBTAddress; }
            // Same coupling as SiteFID: the name becomes the address. Clone sets the name
            // afterwards, so the copied name survives.
            set { m_LastUsedTVA2020SensorBTAddress = value; m_LastUsedTVA2020SensorBTName = value;  PropertyChanged(); }

        }

        /// <summary>
        /// Gets the last saved/used Bluetooth device name.
        /// </summary>
        public string LastUsedTVA2020SensorBTName
        {
            get { return m_LastUsedTVA2020SensorBTName; }
            set { m_LastUsedTVA2020SensorBTName = value; PropertyChanged(); }
        }


        /// <summary>
        /// Gets the last saved/used Bluetooth device address.
        /// </summary>
        public string LastUsedIRwinSensorBTAddress
        {
            get { return m_LastUsedIRwinSensorBTAddress; }
            // Unlike SiteFID and TVA2020, this setter leaves the IRwin name untouched.
            set { m_LastUsedIRwinSensorBTAddress = value; PropertyChanged(); }

        }

        /// <summary>
        /// Gets the last saved/used Bluetooth device name.
        /// </summary>
        public string LastUsedIRwinSensorBTName
        {
            get { return m_LastUsedIRwinSensorBTName; }
            set { m_LastUsedIRwinSensorBTName = value; PropertyChanged(); }
        }




        /// <summary>
        /// Gets the filter utilized when discovering Bluetooth devices.
        /// Default is "ESD200*"
        /// </summary>
        public string SensorBTNameFilter
        {
            get { return m_sensorBTNameFilter; }
            set { m_sensorBTNameFilter = value; PropertyChanged(); }
        }

    
        /// <summary>
        /// Play any sounds
        /// </summary>
        public bool PlayAudio
        {
            get { return m_playAudio; }
            // The audio setters do not call PropertyChanged, so toggling sounds alone does not
            // mark the settings dirty.
            set { m_playAudio = value; }
        }
        
        /// <summary>
        /// Play Warn1 sound
        /// </summary>
        public bool PlayAudioWarn1
        {
            get { return m_playAudioWarn1; }
            set { m_playAudioWarn1 = value; }
        }
        
        /// <summary>
        /// Play Warn2 sound
        /// </summary>
        public bool PlayAudioWarn2
        {
            get { return m_playAudioWarn2; }
            set { m_playAudioWarn2 = value; }
        }

        /// <summary>
        /// Play Exceedance sound
        /// </summary>
        public bool PlayAudioExceedance
        {
            get { return m_playAudioExceedance; }
            set { m_playAudioExceedance = value; }
        }


                /// <summary>
        /// Get the audioFile for WARN1
        /// </summary>
        public string AudioFileWarn1
        {
            get { return m_audioFileWarn1; }
            set { m_audioFileWarn1 = value; }
        }
        
        /// <summary>
        /// Get the audioFile for WARN2
        /// </summary>
        public string AudioFileWarn2
        {
            get { return m_audioFileWarn2; }
            set { m_audioFileWarn2 = value; }
        }
        
        /// <summary>
        /// Get the audioFile for EXCEEDANCE
        /// </summary>
        public string AudioFileExceedance
        {
            get { return m_audioFileExceedance; }
            set { m_audioFileExceedance = value; }
        }


        /// <summary>
        /// WARN2 is for when the background file current to within X (x=settings value) hours otherwise it is WARN1
        /// </summary>
        public int BackgroundFileOutOfDateHours_Warn
        {
            get { return m_BackgroundFileOutOfDateHours_Warn; }
            set
			{
				// Zero or Int32.MinValue restores the 4 hour default, unlike the sample rates,
				// which fall back to 1.
				if (value == 0 || value == Int32.MinValue)
				{
					m_BackgroundFileOutOfDateHours_Warn = 4;
				}
				else
				{
					m_BackgroundFileOutOfDateHours_Warn = value;
				}
				PropertyChanged();
			}
        }

        /// <summary>
        ///  Specifies the interval in minutes in which the input file is saved
        ///  to the standard save path
        /// </summary>
        public int AutoSaveInterval
        {
            get { return m_AutoSaveInterval; }
            set
			{
				// Zero or Int32.MinValue gives 1 minute, not the 15 minute default.
				if (value == 0 || value == Int32.MinValue)
				{
					m_AutoSaveInterval = 1;
				}
				else
				{
					m_AutoSaveInterval = value;
				}
				PropertyChanged();
			}
        }


        /// <summary>
        /// How long will a cal file be current before creating a warn?.
        /// </summary>
        public int CalibrationFileOutOfDateHours_Warn
        {
            get { return m_CalibrationFileOutOfDateHours_Warn; }
            set
			{
				// Zero or Int32.MinValue restores the 8 hour default.
				if (value == 0 || value == Int32.MinValue)
				{
					m_CalibrationFileOutOfDateHours_Warn = 8;
				}
				else
				{
					m_CalibrationFileOutOfDateHours_Warn = value;
				}
				PropertyChanged();
			}
        }


        /// <summary>
        /// Use a high background (e.g. previous background?)
        /// </summary>
        public bool UseHighBackground
        {
            get { return m_UseHighBackground; }
            set { m_UseHighBackground = value; PropertyChanged(); }
        }

        /// <summary>
        /// Enable debug mode where you can use a stub class to simulate an instrument
        /// instead of using an ESD
        /// </summary>
        public bool OperateInDebugMode
        {
            get { return m_OperateInDebugMode; }
            set { m_OperateInDebugMode = value; PropertyChanged(); }
        }



       /// <summary>
       /// Is the user licensed to use the instrument
       /// </summary>
        public bool IsLicenceVerified
        {
            get
            {
                return m_IsLicenceVerified;
            }
            set
            {
                m_IsLicenceVerified = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// The license key
        /// </summary>
        public string LicenseKey
        {
            get
            {
                return m_LicenseKey;
            }
            set
            {
                m_LicenseKey = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Last User of Instrument
        /// </summary>
        public string LastUser
        {
            get
            {
                return m_LastUser;
            }
            set
            {
                // No PropertyChanged here or in the other last-used site setters below.
                m_LastUser = value;

            }
        }



        /// <summary>
        /// Last ID entered
        /// </summary>
        public string LastUsedSiteID
        {
            get
            {
                return m_LastUsedSiteID;
            }
            set
            {
                m_LastUsedSiteID = value;
            }
        }

        /// <summary>
        /// Last Team Name
        /// </summary>
        public string LastUsedTeamName
        {
            get
            {
                return m_LastUsedTeamName;
            }
            set
            {
                m_LastUsedTeamName = value;
            }
        }


        /// <summary>
        /// Last Name entered
        /// </summary>
        public string LastUsedSiteName
        {
            get
            {
                return m_LastUsedSiteName;
            }
            set
            {
                m_LastUsedSiteName = value;
            }
        }

       
        /// <summary>
        /// Last Event entered
        /// </summary>
        public string LastUsedSiteEvent
        {
            get
            {
                return m_LastUsedSiteEvent;
            }
            set
            {
                m_LastUsedSiteEvent = value;
            }
        }

        /// <summary>
        /// Last Team
        /// </summary>
        public string LastUsedSiteTeam
        {
            get
            {
                return m_LastUsedSiteTeam;
            }
            set
            {
                m_LastUsedSiteTeam = value;
            }
        }

        /// <summary>
        /// Last Grid
        /// </summary>
        public string LastUsedSiteGrid
        {
            get
            {
                return m_LastUsedSiteGrid;
            }
            set
            {
                m_LastUsedSiteGrid = value;
            }
        }

        /// <summary>
        /// A list of remark texts that can be embedded in the file
        /// with the TimeStamp Method
        /// </summary>
        public List<Comment> Comments
        {
            get
            {
                // Created lazily, so callers never see null even after a null was assigned or
                // deserialised.
                if (m_Comments == null)
                {
                    m_Comments = new List<Comment>();

                }
                return m_Comments;
            }
            set
            {
                // Stores the reference as given. Clone passes the same list, so both settings
                // objects share one comment collection.
                m_Comments = value;
            }

        }

        /// <summary>
        /// Should the application display Averaged Integrated Readings?
        /// </summary>
        public bool Integrated_UseAveragedIntegratedReadings
        {
            get { return m_Integrated_UseAveragedIntegratedReadings; ; }
            set { m_Integrated_UseAveragedIntegratedReadings = value; PropertyChanged(); }
        }

        /// <summary>
        /// A global set of variables that are shared across
        /// the  configuration
        /// </summary>
        public SiteGlobalConfig  SiteGlobalConfig
        {
            get { return m_SiteGlobalConfig; }
            // A null assignment is accepted. The constructor creates an instance only to start
            // with a non-null value.
            set { m_SiteGlobalConfig = value; PropertyChanged();}
        }

         /// <summary>
         /// Should the application display Highest Integrated Readings?
         /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public bool Integrated_UseHighestIntegratedReadings
        {
            // The inverse of the averaged flag. It is not serialised and shares the same field, so
            // the two can never disagree.
            get { return !m_Integrated_UseAveragedIntegratedReadings; }
            set { m_Integrated_UseAveragedIntegratedReadings = !value; PropertyChanged(); }
        }

        /// <summary>
        /// The SSFile Name that is used and opened when the application starts.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public string SSFileName
        {
            // Not serialised itself; it persists through DefaultGNSSContact, which is.
            get { return m_GNSSContact.SSFFileLocation; }
            set { m_GNSSContact.SSFFileLocation = value; PropertyChanged(); }
        }


        /// <summary>
        /// The default GNSS Contact used as a comparison for determine
        /// if a file requires saving.  No longer used because the old logic
        /// seems to be location, PDOP and HFPrecision based.
        /// </summary>
        public GNSSContact DefaultGNSSContact
        {
            get { return m_GNSSContact; }
            set { m_GNSSContact = value; PropertyChanged(); }
        }

        /// <summary>
        /// Stores the map zoom level
        /// </summary>
        public int Map_ZoomLevel
        {
            get { return m_Map_ZoomLevel; }
            // No PropertyChanged, so a zoom change alone does not trigger a save.
            set { m_Map_ZoomLevel = value; }
        }

        /// <summary>
        /// The type of WDA device that is detected or will be selected for
        /// use.
        /// </summary>
        public string SelectedWDA
        {
            get
            {
                return m_SelectedWDA;
            }
            set
            {
                m_SelectedWDA = value;
            }
        }

        /// <summary>
        /// The Com port that is used to communicate with the WDA device
        /// </summary>
        public string SelectedWDACommPort
        {
            get
            {
                return m_SelectedWDACommPort;
            }
            set
            {
                m_SelectedWDACommPort = value;
            }
        }


        public string SelectedTVACommPort
        {
            get
            {
                return m_SelectedTVACommPort;
            }
            set
            {
                m_SelectedTVACommPort = value;
            }
        }

        /// <summary>
        /// Drives FlameOutCode and all the Using...Device checks, which compare against exact,
        /// case-sensitive names.
        /// </summary>
        public string SensorDeviceName
        {
            get
            {
                return m_SensorDeviceName;
            }
            set
            {
                m_SensorDeviceName = value;
            }
        }

        /// <summary>The same sensor: kind, Bluetooth address and WDA mode.</summary>
        public bool UsesSameSensorAs(UserSettings other)
        {
            return SensorDeviceName == other.SensorDeviceName && SensorBTAddress == other.SensorBTAddress &&
                SelectedWDA == other.SelectedWDA;
        }

        public bool UsingSiteFIDDevice
        {
            get
            {
                // Exact, case-sensitive match on the device name.
                return this.SensorDeviceName == "SiteFID";
            }
        }

        public bool UsingTVA1000Device
        {
            get
            {
                return this.SensorDeviceName == "TVA1000";
            }
        }

        public bool UsingTVA2020Device
        {
            get
            {
                return this.SensorDeviceName == "TVA2020";
            }
        }
        public bool UsingTVADevice
        {
            get
            {
                // True for either TVA model, but not for IRwin.
                return this.SensorDeviceName == "TVA2020" ||  this.SensorDeviceName == "TVA1000";
            }
        }

        public bool UsingIRwinDevice
        {
            get
            {
                return this.SensorDeviceName == "IRwin";
            }
        }




         #endregion

        #region PeriodProperties

        /// <summary>
        /// Excluded from XML. It persists only through PeriodType, Period and Year, which rebuild
        /// it.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public PeriodObject PeriodObject
        {
            get
            {
                return m_PeriodObject;
            }
            set
            {
                m_PeriodObject = value;
            }
        }

        public string PeriodType
        {
            get
            {
                // Throws if PeriodObject has been set to null. The constructor guarantees an
                // instance.
                return this.PeriodObject.PeriodTypeStringLong;
            }
            set
            {
                // Forwards to the current object. When deserialising, PeriodType must be applied
                // before Year, because Year rebuilds the object from this value.
                this.PeriodObject.PeriodTypeString = value;
            }
        }

        public long Period
        {
            get
            {
                return this.PeriodObject.PeriodValue;
            }
            set
            {
                // Same ordering concern: Year reads Period when it rebuilds the object.
                this.PeriodObject.PeriodValue = value;
            }
        }

        public int Year
        {
            get
            {
                // Throws if PeriodObject is null, whereas the setter checks for null.
                return this.PeriodObject.PeriodDate.Year;
            }
            set
            {
                try
                {
                    if (this.PeriodObject != null)
                    {
                        // currentDate is read but not used.
                        DateTime currentDate = this.PeriodObject.PeriodDate;

                        // Int32.MinValue leaves the existing period unchanged.
                        if (value != Int32.MinValue)
                        {
                            // Replaces the object rather than mutating it, so an instance shared
                            // with another settings object is left alone.
                            this.PeriodObject = new PeriodObject(this.PeriodObject.PeriodTypeString, Period, value);
                        }
                    }
                }
                catch (Exception)
                {
                }

            }
        }

        #endregion
            #region AMethod

        /// <summary>
        /// Creates a copy of the settings
        /// </summary>
        /// <returns></returns>
        public object Clone()
        {
            // The copy starts from constructor defaults. Any property not assigned below keeps its
            // default, e.g. SiteGlobalConfig and the last-used site and team fields.
            UserSettings settings = new UserSettings();

            //Preserve changes that are made on the main screen
            settings.AccuracyLevel_Pct = this.AccuracyLevel_Pct;
            settings.Background_SampleRate_Seconds = this.Background_SampleRate_Seconds;
            settings.CalibrationPrecision_Threshold_Pct = this.CalibrationPrecision_Threshold_Pct;
            // Goes to the unused m_FlameOutCode field. The per-device codes are copied on the next
            // lines.
            settings.FlameOutCode = this.FlameOutCode;
            settings.SiteFIDFlameOutCode = this.SiteFIDFlameOutCode;
            settings.TVAFlameOutCode = this.TVAFlameOutCode;
            settings.Instantaneous_SampleRate_Seconds = this.Instantaneous_SampleRate_Seconds;
            settings.Integrated_SampleRate_Seconds = this.Integrated_SampleRate_Seconds;
            settings.ResponseTime_Threshold_Seconds = this.ResponseTime_Threshold_Seconds;

			//Preserve the Last Used Bluetooth
            settings.SensorBTAddress = this.SensorBTAddress;
            settings.SensorBTName = this.SensorBTName;
            // The address setter also sets the name, so the name is copied after it.
            settings.LastUsedSiteFIDSensorBTAddress = this.LastUsedSiteFIDSensorBTAddress;
            settings.LastUsedSiteFIDSensorBTName = this.LastUsedSiteFIDSensorBTName;

            settings.LastUsedTVASensorBTAddress = this.LastUsedTVASensorBTAddress;
            settings.LastUsedTVASensorBTName = this.LastUsedTVASensorBTName;

            settings.LastUsedTVA2020SensorBTAddress = this.LastUsedTVA2020SensorBTAddress;
            settings.LastUsedTVA2020SensorBTName = this.LastUsedTVA2020SensorBTName;

            settings.LastUsedIRwinSensorBTAddress = this.LastUsedIRwinSensorBTAddress;
            settings.LastUsedIRwinSensorBTName = this.LastUsedIRwinSensorBTName;



            settings.SensorBTNameFilter = this.SensorBTNameFilter;

            settings.PlayAudio = this.PlayAudio;
            settings.PlayAudioExceedance = this.PlayAudioExceedance;
            settings.PlayAudioWarn1 = this.PlayAudioWarn1;
            settings.PlayAudioWarn2 = this.PlayAudioWarn2;

            settings.AudioFileExceedance = this.AudioFileExceedance;
            settings.AudioFileWarn1 = this.AudioFileWarn1;
            settings.AudioFileWarn2 = this.AudioFileWarn2;
            settings.BackgroundFileOutOfDateHours_Warn = this.BackgroundFileOutOfDateHours_Warn;
            settings.CalibrationFileOutOfDateHours_Warn = this.CalibrationFileOutOfDateHours_Warn;
            settings.UseHighBackground = this.UseHighBackground;
            settings.OperateInDebugMode = this.OperateInDebugMode;

            //Fix for Recovery App taken from TVA, for some reason it not there
            settings.IsDirty = false;

            // Shares the same list instance, not a copy.
            settings.Comments = Comments;

            //Update for the name change
            settings.Integrated_UseAveragedIntegratedReadings = this.Integrated_UseAveragedIntegratedReadings;

            settings.Map_ZoomLevel = this.Map_ZoomLevel;

            settings.AutoSaveInterval = this.AutoSaveInterval;

            settings.SelectedWDA = this.SelectedWDA;
            settings.SelectedWDACommPort = this.SelectedWDACommPort;

            settings.SelectedTVACommPort = this.SelectedTVACommPort;
            settings.SensorDeviceName = this.SensorDeviceName;


            //PeriodTypes
            
            settings.PeriodObject = this.PeriodObject;
            settings.PeriodType = this.PeriodType;
            settings.Period = this.Period;

            // Must follow PeriodType and Period, because it rebuilds the object from them.
            settings.Year = this.Year;

            //GPS Checks
            settings.DefaultGNSSContact = this.DefaultGNSSContact.Clone();
            settings.SSFileName = this.SSFileName;

            settings.IsLicenceVerified = this.IsLicenceVerified;
            settings.LicenseKey = this.LicenseKey;

            return settings;
        }


        #endregion




    }
}
