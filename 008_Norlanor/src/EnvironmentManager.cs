/*
 * Reports facts about the running device and application: screen size, DPI and scale, a short
 * platform code, paths derived from the executable, versions of nearby DLLs and the executable,
 * physical memory and runtime version. Most values are computed on first read and cached, with -1,
 * null or empty meaning not yet computed, so a lookup yielding null or empty is tried again later.
 * AppPathAndFile feeds AppName and AppPath. AppPath feeds AppDataPath, BlueprintPath and the file
 * scans. PathSubstitution expands tokens into AppPath or AppDataPath. The internal constructor
 * keeps creation inside the assembly.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Norlanor;
using System.Windows.Forms;
using System.Drawing;

namespace Norlanor
{
	public class EnvironmentManager
	{
	    /// <summary>
	    /// These are the placeholder tokens PathSubstitution recognises. They must stay lowercase
	    /// because the input path is lowercased before matching.
	    /// </summary>
	    private const string PATHSUB_APPPATH = "[apppath]";
	    private const string PATH_APPDATAPATH = "[appdatapath]";
		private const string LOGGER_NAME = "Nuvo.EnvironmentManager";

		#region Public Properties

		// ScreenWidth
		// The width of the screen
		public int ScreenWidth
		{
			get
			{
				return Screen.PrimaryScreen.Bounds.Width;
			}
		}

		// ScreenHeight
		// The height of the screen
		public int ScreenHeight
		{
			get
			{
				return Screen.PrimaryScreen.Bounds.Height;
			}
		}

        /// <summary>
        /// A value of -1 marks the DPI as not yet measured.
        /// </summary>
        double _screenDPI = -1;
        // ScreenDPI  - Note: uses hack calculations
        public double ScreenDPI
        {
            get
            {
                if (_screenDPI == -1)
                {
                    // We need the horizontal and vertical resolution of the display device, in 
                    // dots-per-inch (dpi). Initialize a one-pixel bitmap with data, retrieve its 
                    // Graphics object, and from that determine its horizontal and vertical resolution. 
                    using (Bitmap tmpbitmap = new Bitmap(1, 1))
                    {
                        // Drawing on a 1×1 bitmap yields a Graphics object whose DpiX reflects the
                        // display; only the horizontal value is kept.
                        using (Graphics g = Graphics.FromImage(tmpbitmap))
                        {
                            _screenDPI = g.DpiX;
                        }
                    }
                }
                return _screenDPI;
            }
        }

        double _screenScaleFactor = -1;
        public double ScreenScaleFactor
        {
            get
            {
                // The scale is relative to 96 dpi, e.g. 192 dpi gives 2.0 and 96 dpi gives 1.0.
                if (_screenScaleFactor == -1)
                    _screenScaleFactor = (ScreenDPI / (double)96);
                return _screenScaleFactor;
            }
        }

		string _devicePlatformID;
		// DeviceOS
		// DeviceOS checks to see if it running on a PC, Pocket PC, Pocket PC 2003, or Smart Phone
		// and returns a string based on value
		public string DevicePlatformID
		{
			get
			{
				// The code is computed once. It is WIN for desktop Windows and CE for generic or
				// unlisted Windows CE platforms. It is WM for Pocket PC from OS major version 5,
				// and NS otherwise.
				if (string.IsNullOrEmpty(_devicePlatformID))
				{
					switch (Environment.OSVersion.Platform)
					{
						case PlatformID.Win32NT:
						case PlatformID.Win32S:
						case PlatformID.Win32Windows:
							_devicePlatformID = "WIN";
							break;
						case PlatformID.WinCE:
							switch (Microsoft.WindowsCE.Forms.SystemSettings.Platform)
							{
								case Microsoft.WindowsCE.Forms.WinCEPlatform.WinCEGeneric:
									_devicePlatformID = "CE";
									break;
								case Microsoft.WindowsCE.Forms.WinCEPlatform.PocketPC:
									if (Environment.OSVersion.Version.Major < 5)
										_devicePlatformID = "NS";
									else
										_devicePlatformID = "WM";
									break;
								case Microsoft.WindowsCE.Forms.WinCEPlatform.Smartphone:
									_devicePlatformID = "NS";
									break;
								default:
									_devicePlatformID = "CE";
									break;
							}
							break;
                        case PlatformID.Unix:
						case PlatformID.Xbox:
                        default:
							_devicePlatformID = "NS";
							break;
					}
				}
				return _devicePlatformID;
			}
		}

		string _OEMInfo;
		// OEMInfo
		// returns the OEMInfo of the unit the application is running on
		public string OEMInfo
		{
			get
			{
				if (string.IsNullOrEmpty(_OEMInfo))
				{
					StringBuilder strBuilder = new StringBuilder(50);
					// The buffer holds up to 50 characters. If the call fails, the field stays
					// null and the next read calls it again.
					if (PInvoke.SystemParametersInfo(0x102, (uint)strBuilder.Capacity, strBuilder, 0))
						_OEMInfo = strBuilder.ToString();
				}
				return _OEMInfo;
			}
		}

		string _appPathAndFile;
		// AppPathAndFile
		// Returns the fully qualified AppPath\AppName.Extension of the running application
		public string AppPathAndFile
		{
			get
			{
				if (string.IsNullOrEmpty(_appPathAndFile))
				{
				    const int maxPath = 260;
                    // 260 UTF-16 characters need 520 bytes; the API receives the character count,
                    // not the byte count.
                    var buffer = new byte[maxPath * 2];
                    int size = PInvoke.GetModuleFileNameW(System.IntPtr.Zero, buffer, maxPath);

                    // The return value is a character count, so it is doubled to get bytes, e.g.
                    // 30 characters are decoded from the first 60 bytes. A return of 0 means
                    // failure and leaves the field empty for a retry.
                    if (size > 0)
                    {
                        // The string is UTF-16, who knows why even on desktop.
                        _appPathAndFile = System.Text.Encoding.Unicode.GetString(buffer, 0, size * 2);
                    }
				}
				return _appPathAndFile;
			}
		}

		string _appName;
		// AppName
		// Returns the name of the running application, also the name 
		// of the executable
		public string AppName
		{
			get
			{
				// For example, \Program Files\App\App.exe gives App.
				if (string.IsNullOrEmpty(_appName))
					_appName = Path.GetFileNameWithoutExtension(AppPathAndFile);
				return _appName;
			}
		}

		string _appPath;
		// AppPath
		// Returns the path to the running executable
		public string AppPath 
		{
			get
			{
				// The trailing separator lets callers append names directly, e.g. \Program
				// Files\App\App.exe gives \Program Files\App\.
				if (string.IsNullOrEmpty(_appPath))
					_appPath = Path.GetDirectoryName(AppPathAndFile) + Path.DirectorySeparatorChar;
				return _appPath;
			}
		}

		string _appDataPath;
		// AppDataPath
		// returns the appdatapath of the running application
		public string AppDataPath
		{
			get
			{
				// The result always ends with a separator, since it is built from AppPath plus two
				// folder names each followed by one.
				if (string.IsNullOrEmpty(_appDataPath))
				{
				  // Under the program's folder, fixed rather than queried.
				  _appDataPath = AppPath + "Application Data" + Path.DirectorySeparatorChar + "ProSEM" + Path.DirectorySeparatorChar;
				}
				return _appDataPath;
			}
		}

		string _blueprintPath;
		public string BlueprintPath
		{
			get
			{
				// The path is built once as AppPath + blueprints\W<width>_H<height>\, e.g.
				// \App\blueprints\W240_H320\.
				if (string.IsNullOrEmpty(_blueprintPath))
				{
					// Calculate ScreenWith and ScreenHeight in dpi 96
					StringBuilder sb = new StringBuilder();
					int screenWidthDpi96 = (int)((double)ScreenWidth / _screenScaleFactor);
					screenWidthDpi96 = 240;
					int screenHeightDpi96 = (int)((double)ScreenHeight / _screenScaleFactor);
					screenHeightDpi96 = 320;

					sb.Append(this.AppPath);
					sb.Append("blueprints");
					sb.Append(Path.DirectorySeparatorChar);
					sb.Append("W");
					sb.Append(screenWidthDpi96.ToString());
					sb.Append("_H");
					sb.Append(screenHeightDpi96.ToString());
					sb.Append(Path.DirectorySeparatorChar);
					_blueprintPath = sb.ToString();
				}
				return _blueprintPath;
			}
		}

		public DateTime SystemDate
		{
			get { return DateTime.Now; }
		}

		public string CopyRightInfo
		{
			get
			{
				// The text is rebuilt on each read from three localized lines separated by
				// newlines, so a culture change shows on the next read.
				StringBuilder sb = new StringBuilder();
				sb.Append(CultureManager.GetString("System.CopyRightLine1"));
				sb.Append(Environment.NewLine);
				sb.Append(CultureManager.GetString("System.CopyRightLine2"));
				sb.Append(Environment.NewLine);
				sb.Append(CultureManager.GetString("System.CopyRightLine3"));
				return sb.ToString();
			}
		}

		List<InstalledComponent> _installedComponents;

		public List<InstalledComponent> InstalledComponents
		{
			get
			{
				// The list is built once. If the application folder is missing, an empty list is
				// cached and never rebuilt.
				if (_installedComponents == null)
				{
					_installedComponents = new List<InstalledComponent>();
					List<InstalledComponent> nuvoComponents = new List<InstalledComponent>();
					List<InstalledComponent> elkinsComponents = new List<InstalledComponent>();
					List<InstalledComponent> thirdPartyComponents = new List<InstalledComponent>();

					// AppPath's trailing separator is dropped before the folder is opened.
					DirectoryInfo di = new DirectoryInfo(this.AppPath.Substring(0, this.AppPath.Length - 1));
					if (di.Exists)
					{
						FileInfo[] fis = di.GetFiles("*.dll");

						for (int i = 0; i < fis.Length; i++)
						{
							InstalledComponent ic = new InstalledComponent();

							try
							{
								FileVersionInfo fileInfo = FileVersionInfo.GetVersionInfo(fis[i].FullName);
								string[] fiPartsArray = fileInfo.FileName.Split(Path.DirectorySeparatorChar);
								// This takes the last path segment, cuts its final four characters
								// (".dll") and lowercases the rest, e.g. \App\Foo.Bar.DLL gives
								// foo.bar.
								string fileName = fiPartsArray[fiPartsArray.Length - 1].Substring(0, fiPartsArray[fiPartsArray.Length - 1].Length - 4).ToLower();
								ic.FileName = fileName;
								ic.FileVersion = string.Format("{0}.{1}.{2}.{3}", fileInfo.FileMajorPart, fileInfo.FileMinorPart, fileInfo.FileBuildPart, fileInfo.FilePrivatePart);
								ic.ProductVersion = string.Format("{0}.{1}.{2}.{3}", fileInfo.ProductMajorPart, fileInfo.ProductMinorPart, fileInfo.ProductBuildPart, fileInfo.ProductPrivatePart);
							}
							catch
							{
								// Any failure while reading version data keeps the fields already
								// filled and puts localized unknown markers in the rest.
								if (string.IsNullOrEmpty(ic.FileName))
									ic.FileName = fis[i].Name;
								if (string.IsNullOrEmpty(ic.FileVersion))
									ic.FileVersion = CultureManager.GetString("System.UnknownFileVersion");
								if (string.IsNullOrEmpty(ic.ProductVersion))
									ic.ProductVersion = CultureManager.GetString("System.UnknownProductVersion");
							}

							// Files are sorted into three groups by lowercase name prefix, and
							// each group gets its own localized category label.
							if (fis[i].Name.ToLower().StartsWith("nuvo"))
							{
								ic.Category = CultureManager.GetString("System.NuvoCategory");
								nuvoComponents.Add(ic);
							}
							else if (fis[i].Name.ToLower().StartsWith("elkins"))
							{
								ic.Category = CultureManager.GetString("System.ElkinsCategory");
								elkinsComponents.Add(ic);
							}
							else
							{
								ic.Category = CultureManager.GetString("System.ThirdPartyCategory");
								thirdPartyComponents.Add(ic);
							}
						}

						// Groups are appended in a fixed order, the two prefix groups first and
						// all other files last, each keeping directory order.
						foreach (InstalledComponent ic in nuvoComponents)
							_installedComponents.Add(ic);

						foreach (InstalledComponent ic in elkinsComponents)
							_installedComponents.Add(ic);

						foreach (InstalledComponent ic in thirdPartyComponents)
							_installedComponents.Add(ic);
					}
				}
				return _installedComponents;
			}
		}

		string _exeVersion = null;
		// ExeVersion
		// Returns the version from the executable
		public string ExeVersion
		{
			get
			{
				if (string.IsNullOrEmpty(_exeVersion))
				{
					// AppPath is read through the core singleton's EnvironmentManager rather than
					// through this instance.
					DirectoryInfo di = new DirectoryInfo(NorlanorCore.Instance.EnvironmentManager.AppPath.Substring(0, NorlanorCore.Instance.EnvironmentManager.AppPath.Length - 1));

					if (di.Exists)
					{
						FileInfo[] fis = di.GetFiles("*.exe");

						// Only the executable whose name matches AppName, ignoring case, is read.
						for (int i = 0; i < fis.Length; i++)
						{
							if (this.AppName.Equals(Path.GetFileNameWithoutExtension(fis[i].FullName), StringComparison.OrdinalIgnoreCase))
							{
								FileVersionInfo fileInfo = FileVersionInfo.GetVersionInfo(fis[i].FullName);

								try
								{
									_exeVersion = string.Format("{0}.{1}.{2}.{3}", fileInfo.FileMajorPart, fileInfo.FileMinorPart, fileInfo.FileBuildPart, fileInfo.FilePrivatePart);
								}
								catch
								{
									_exeVersion = CultureManager.GetString("System.UnknownExeVersion");
								}
							}
						}

						// No match gives a localized unknown marker. If the folder is missing, the
						// value stays null and the folder is checked again on the next read.
						if (string.IsNullOrEmpty(_exeVersion))
							_exeVersion = CultureManager.GetString("System.UnknownExeVersion");
					}
				}

				return _exeVersion;
			}
		}
		
		public UInt32 TotalPhysMemory
		{
			get
			{
				PInvoke.MEMORYSTATUS mem = new PInvoke.MEMORYSTATUS();
				PInvoke.GlobalMemoryStatus(mem);
				// The byte count is divided by 1048576 (2^20) to report megabytes, e.g. 67108864
				// bytes gives 64. Each read queries the system again.
				return Convert.ToUInt32(mem.dwTotalPhys / 1048576u);
			}
		}
		
		public UInt32 AvailablePhysMemory
		{
			get
			{
				PInvoke.MEMORYSTATUS mem = new PInvoke.MEMORYSTATUS();
				PInvoke.GlobalMemoryStatus(mem);
				return Convert.ToUInt32(mem.dwAvailPhys / 1048576u);
			}
		}

		public string DotNetFrameworkName
		{
			get
			{
				return CultureManager.GetString("System.CompactFrameworkName");
			}
		}

		public string DotNetFrameworkVersion
		{
			get
			{
				StringBuilder sb = new StringBuilder();
				sb.Append(Environment.Version.ToString());
				// Known runtime version strings get a label appended after the number; any other
				// version is returned as the number alone.
				switch (Environment.Version.ToString())
				{
					case "1.0.2268.0":
						sb.Append(" (RTM)");
						break;
					case "1.0.3111.0":
						sb.Append(" (SP1)");
						break;
					case "1.0.3226.0":
						sb.Append(" (SP2-R)");
						break;
					case "1.0.3227.0":
						sb.Append(" (SP2-B)");
						break;
					case "1.0.3316.0":
						sb.Append(" (SP2)");
						break;
					case "1.0.4177.0":
						sb.Append(" (SP3-B)");
						break;
					case "1.0.4292.0":
						sb.Append(" (SP3)");
						break;
					case "1.0.4292.2":
						sb.Append(" (SP3WM5)");
						break;
					case "2.0.5056.0":
						sb.Append(" (B2)");
						break;
					case "2.0.6103.0":
						sb.Append(" (SP1-B)");
						break;
					case "2.0.6129.0":
						sb.Append(" (SP1)");
						break;
					case "2.0.7045.0":
						sb.Append(" (SP2)");
						break;
				}
				return sb.ToString();
			}
		}
		#endregion

        #region Internal
        // Internal to force singleton access through NuvoCore
        internal EnvironmentManager()
		{
		}
        #endregion

	    public string PathSubstitution(string path)
	    {
	        // The whole path is lowercased first, so the result is lowercase apart from the
	        // inserted folder. For example, "[AppPath]Data\X.xml" gives AppPath + "data\x.xml". A
	        // null path throws.
	        string lower = path.ToLower();

	        // Only one token kind is expanded. [apppath] is checked first, so a path holding both
	        // tokens leaves [appdatapath] in place. Every occurrence of the chosen token is
	        // replaced.
	        if (lower.Contains(PATHSUB_APPPATH))
	        {
	            return lower.Replace(PATHSUB_APPPATH, AppPath);
	        }
            else if (lower.Contains(PATH_APPDATAPATH))
	        {
	            return lower.Replace(PATH_APPDATAPATH, AppDataPath);
	        }
            // A path with neither token comes back lowercased but otherwise unchanged.
            return lower;
            
	    }
	}
}
