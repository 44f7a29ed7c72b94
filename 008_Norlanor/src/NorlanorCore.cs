/*
 * NorlanorCore is a process-wide singleton that runs the application's life cycle.
 * StartApplication refuses to run a second copy, hides the taskbar and blocks in the splash form's
 * message loop, turning any escaping exception into a fatal-error file and a shutdown.
 * LoadApplication runs in a fixed order: configuration, logging, user settings, device detection,
 * device and theme setup, plug-ins and then workflows, reporting each step through StatusMessage.
 * The manager properties create their objects on first read. ShutDownApplication undoes the work
 * in reverse: it notifies listeners, stops and disposes plug-ins and managers, restores the
 * taskbar, stops logging and exits.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Norlanor.Configuration;
using Norlanor.Util;

namespace Norlanor
{
	public class NorlanorCore
	{
		private const string LOGGER_NAME = "Norlanor.NorlanorCore";

		public delegate void ApplicationClosingEventHandler(object sender, EventArgs e);
		public event ApplicationClosingEventHandler ApplicationClosing = null;

		/// <summary>
		/// Created on the first read of Instance and reused from then on.
		/// </summary>
		private static NorlanorCore s_instance;

		/// <summary>
		/// Set by DetermineDevice, which falls back to "default", and used by LoadPlugIns to choose
		/// the plug-in list for this device.
		/// </summary>
		private string _currentDeviceKey;
		private NorlanorConfig _norlanorConfig;
		/// <summary>
		/// Keyed by PlugInKey exactly as written in the manifest; when a key repeats, the first
		/// instance loaded is kept.
		/// </summary>
		private Dictionary<string, INorlanorPlugIn> _plugInDictionary;

		private SplashScreen _splash;
		private EnvironmentManager _environmentManager;
		private UserSettingsManager _userSettingsManager;
		private ThemeManager _themeManager;
		private Workflow.WorkflowManager _workflowManager;
		private DeviceManager _deviceManager;
		private CultureManager _cultureManager;
		private AlertManager _alertManager;

		public static NorlanorCore Instance
		{
			get
			{
				if (s_instance == null)
					s_instance = new NorlanorCore();

				return s_instance;
			}
		}

		internal NorlanorConfig NorlanorConfig
		{
			get { return _norlanorConfig; }
		}

		/// <summary>
		/// Each manager property builds its object on first read. ShutDownApplication nulls these
		/// fields, so a read after shutdown builds a new instance.
		/// </summary>
		public EnvironmentManager EnvironmentManager
		{
			get
			{
				if (_environmentManager == null)
					_environmentManager = new EnvironmentManager();

				return _environmentManager;
			}
		}

		public UserSettingsManager UserSettingsManager
		{
			get
			{
				if (_userSettingsManager == null)
					_userSettingsManager = new UserSettingsManager();

				return _userSettingsManager;
			}
		}

		public ThemeManager ThemeManager
		{
			get
			{
				if (_themeManager == null)
					_themeManager = new ThemeManager();

				return _themeManager;
			}
		}

		public Workflow.WorkflowManager WorkflowManager
		{
			get
			{
				if (_workflowManager == null)
					_workflowManager = new Workflow.WorkflowManager();

				return _workflowManager;
			}
		}

		public DeviceManager DeviceManager
		{
			get
			{
				if (_deviceManager == null)
					_deviceManager = new DeviceManager();

				return _deviceManager;
			}
		}

		public CultureManager CultureManager
		{
			get
			{
				if (_cultureManager == null)
					_cultureManager = new CultureManager();

				return _cultureManager;
			}
		}

		public AlertManager AlertManager
		{
			get
			{
				if (_alertManager == null)
					_alertManager = new AlertManager();

				return _alertManager;
			}
		}

		/// <summary>
		/// The constructor is private, so Instance is the only way to get the core.
		/// </summary>
		private NorlanorCore()
		{
			_plugInDictionary = new Dictionary<string, INorlanorPlugIn>();
		}

		/// <summary>
		/// Returns without doing anything if another copy holds the named mutex. Application.Run
		/// blocks until the splash form's loop ends, so only an exception that escapes that loop
		/// reaches the catch below.
		/// </summary>
		public void StartApplication()
		{
			if (IsInstanceRunning())
				return;

			try
			{
				// The taskbar is hidden before the splash appears; ShutDownApplication shows it
				// again.
				this.DeviceManager.TASKBAR_Hide();

				_splash = new SplashScreen();
				Application.Run(_splash);

			}
			catch (Exception ex)
			{
				// The user sees this message first, because the log file below may fail to write,
				// and the inner catch swallows that failure.
				MessageBox.Show("Fatal Error. Application restart required. The Application will now shut down."
						, "Norlanor Framework");

				try
				{
					StringBuilder strBuilder = new StringBuilder();

					string path = this.EnvironmentManager.AppDataPath;
					if (!Directory.Exists(path))
						Directory.CreateDirectory(path);

					// The name is joined to the folder without a separator, so AppDataPath must
					// end with one.
					string fileName = path + "FatalError.txt";
					// Any earlier file is deleted, so the file only ever holds the latest fatal
					// error.
					if(File.Exists(fileName))
						File.Delete(fileName);

					strBuilder.Append(this.EnvironmentManager.AppName);
					strBuilder.AppendLine(" Fatal Error");
					strBuilder.AppendLine("Time: " + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
					strBuilder.AppendLine("Message:");
					strBuilder.AppendLine(ex.Message);
					strBuilder.AppendLine();
					strBuilder.AppendLine();
					strBuilder.AppendLine("Stack Trace:");
					strBuilder.AppendLine(ex.StackTrace);
					strBuilder.AppendLine();
					strBuilder.AppendLine();
					if (ex.InnerException != null)
						LogInnerException(ex, strBuilder);

					StreamWriter wrtr = new StreamWriter(fileName);
					wrtr.Write(strBuilder.ToString());
					wrtr.Close();

					MessageBox.Show("Error has been logged to file: " + fileName,
							"Error Logged");

					// Shutdown runs only after the log is written and the user has been told where
					// it is.
					ShutDownApplication();

				}
				catch { }
			}
		}

		/// <summary>
		/// Appends the message of ex.InnerException and then recurses one level deeper while a
		/// further inner exception exists. For a chain A, B, C, called with A, it writes B's
		/// message and then C's. The caller must ensure that ex.InnerException is not null.
		/// </summary>
		private void LogInnerException(Exception ex, StringBuilder sb)
		{
			sb.AppendLine("Inner Exception:");
			sb.AppendLine(ex.InnerException.Message);
			if (ex.InnerException.InnerException != null)
				LogInnerException(ex.InnerException, sb);
		}

		/// <summary>
		/// Asks for initial ownership of a named mutex named after AppName. A zero return counts as
		/// "not running"; otherwise the last Win32 error decides.
		/// </summary>
		private bool IsInstanceRunning()
		{
			// See if instance running
			string m_appName = this.EnvironmentManager.AppName;
			if(PInvoke.CreateMutex(IntPtr.Zero, true, m_appName) == 0)
				return false;

			return (Marshal.GetLastWin32Error() == 183);
		}

		/// <summary>
		/// Always logs at INFO level, and forwards to the splash only once it exists. A null
		/// secondary still logs, with a trailing space after primary.
		/// </summary>
		internal void StatusMessage(string primary, string secondary)
		{
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, primary + " " + secondary);
			if (_splash == null)
				return;

			_splash.StatusMessage(primary, secondary);
		}

		/// <summary>
		/// The order matters: later steps read _norlanorConfig, plug-ins are chosen by the device
		/// key that DetermineDevice sets, and workflows come last. If the configuration cannot be
		/// loaded, the method returns with nothing else loaded.
		/// </summary>
		internal void LoadApplication()
		{
			StatusMessage(Norlanor.CultureManager.GetString("System.LoadingCfgMsg"), null);
			if (!LoadNorlanorConfig())
				return;

			StatusMessage(Norlanor.CultureManager.GetString("System.LoadingLogSettingMsg"), null);
			// The first status message above is logged before LogManager is configured here.
			LogManager.Configure();
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, string.Empty);
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, string.Empty);
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, "***************************");
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, "**  APPLICATION LOADING  **");
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, "***************************");
			LogManager.Log(LogLevel.INFO, LOGGER_NAME, string.Empty);
			LogManager.LogMemory(LogLevel.DEBUG, LOGGER_NAME);

			StatusMessage(Norlanor.CultureManager.GetString("System.LoadingUserSettingsMsg"), null);
			this.UserSettingsManager.Load();

			StatusMessage(Norlanor.CultureManager.GetString("System.DeterminDeviceTypeMsg"), null);
			DetermineDevice();

			this.DeviceManager.Configure();
			this.DeviceManager.Load();

			StatusMessage(Norlanor.CultureManager.GetString("System.LoadingThemeMsg"), null);
			this.ThemeManager.LoadDefaultTheme();

			StatusMessage(Norlanor.CultureManager.GetString("System.LoadingPluginsMsg"), null);
			LoadPlugIns();
			LogManager.LogMemory(LogLevel.DEBUG, LOGGER_NAME);

			StatusMessage(Norlanor.CultureManager.GetString("System.LoadingWorkflowMsg"), null);
			// The main and common workflows are loaded before LoadAllWorkflowsAsync is called, and
			// StartMainWorkflow follows without this method waiting on anything in between.
			WorkflowManager.LoadMainWorkflow(_norlanorConfig.MainWorkflowFile);
			WorkflowManager.LoadCommonWorkflow(_norlanorConfig.CommonWorkflowFile);
			WorkflowManager.LoadAllWorkflowsAsync();

			StatusMessage(Norlanor.CultureManager.GetString("System.StartingMainWorkflowMsg"), null);
			WorkflowManager.StartMainWorkflow(_norlanorConfig.MainWorkflowFile);
		}

		/// <summary>
		/// Returns false without logging when config\NorlanorConfig.xml is missing, and logs a
		/// warning when deserialization returns null.
		/// </summary>
		private bool LoadNorlanorConfig()
		{
			bool retVal = false;

			// AppPath is joined directly to the relative name, so it must end with a separator.
			string configFileName = this.EnvironmentManager.AppPath + "config\\NorlanorConfig.xml";
			if (File.Exists(configFileName))
			{
				_norlanorConfig = XMLUtil.FromXMLFile<NorlanorConfig>(configFileName);
				if (_norlanorConfig != null)
					retVal = true;
				else
					LogManager.Log(LogLevel.WARN, LOGGER_NAME, "Unable to load configuration");
			}

			return retVal;
		}

		/// <summary>
		/// Makes two passes over the manifest. The first looks for an exact match on platform ID
		/// and OEM text, both compared ignoring case, and on screen height and width. The second
		/// accepts the first entry whose OEMInfo is empty and whose platform ID matches, whatever
		/// its screen size. For example, a device with platform "P" and OEM "Q" at 240x320, with no
		/// exact entry, takes the first entry listing "P" with no OEM. If neither pass matches, the
		/// key is "default".
		/// </summary>
		private void DetermineDevice()
		{
			_currentDeviceKey = string.Empty;
			DeviceManifest deviceManifest = _norlanorConfig.DeviceManifest;

			if (deviceManifest.DeviceInfoList.Count > 0)
			{
				int count = 0;
				DeviceInfo deviceInfo;

				while (count < deviceManifest.DeviceInfoList.Count)
				{
					deviceInfo = deviceManifest.DeviceInfoList[count];

					if (deviceInfo.DevicePlatformID.Equals(this.EnvironmentManager.DevicePlatformID, StringComparison.InvariantCultureIgnoreCase) &&
						deviceInfo.OEMInfo.Equals(this.EnvironmentManager.OEMInfo, StringComparison.InvariantCultureIgnoreCase) &&
						deviceInfo.ScreenHeight.Equals(this.EnvironmentManager.ScreenHeight) &&
						deviceInfo.ScreenWidth.Equals(this.EnvironmentManager.ScreenWidth))
					{
						_currentDeviceKey = deviceInfo.DeviceKey;
						break;
					}
					count++;
				}

				if (string.IsNullOrEmpty(_currentDeviceKey))
				{
					count = 0;
					while (count < deviceManifest.DeviceInfoList.Count)
					{
						deviceInfo = deviceManifest.DeviceInfoList[count];

						if (string.IsNullOrEmpty(deviceInfo.OEMInfo) &&
							deviceInfo.DevicePlatformID.Equals(this.EnvironmentManager.DevicePlatformID, StringComparison.InvariantCultureIgnoreCase))
						{
							_currentDeviceKey = deviceInfo.DeviceKey;
							break;
						}
						count++;
					}
				}
			}
			else
				LogManager.Log(LogLevel.WARN, LOGGER_NAME, "Device manifest has no devices.");


			if (string.IsNullOrEmpty(_currentDeviceKey))
				_currentDeviceKey = "default";
		}

		/// <summary>
		/// Goes over the device's plug-in list three times, so every plug-in is created before any
		/// is configured, and every one is configured before any is started. A plug-in whose
		/// assembly is missing, fails to load or cannot be created is logged and absent from the
		/// dictionary, so the later passes skip it.
		/// </summary>
		private void LoadPlugIns()
		{
			List<PlugInTypeInfo> currentPlugInTypeList = null;
			PlugInManifest plugInManifest = _norlanorConfig.PlugInManifest;

			// If the manifest has no per-device entries, the list stays null and nothing is
			// loaded.
			if (plugInManifest.PlugInDeviceInfoList.Count > 0)
				currentPlugInTypeList = plugInManifest.GetPlugInTypeInfoListByDevice(_currentDeviceKey);

			if ((currentPlugInTypeList != null) && (currentPlugInTypeList.Count > 0))
			{
				INorlanorPlugIn plugIn = null;
				int count = 0;
				PlugInTypeInfo plugInTypeInfo;

				//Step 1 - Load all the plug-ins into memory
				while (count < currentPlugInTypeList.Count)
				{
					plugInTypeInfo = currentPlugInTypeList[count];

					StatusMessage(Norlanor.CultureManager.GetString("System.LoadingPlugInMsg"), plugInTypeInfo.PlugInKey);

					if (File.Exists(this.EnvironmentManager.AppPath + plugInTypeInfo.AssemblyName))
					{
						System.Reflection.Assembly assembly = null;
						try
						{
							assembly = System.Reflection.Assembly.LoadFrom(this.EnvironmentManager.AppPath + plugInTypeInfo.AssemblyName);
						}
						catch (Exception ex)
						{
							assembly = null;
							LogManager.Log(LogLevel.WARN, LOGGER_NAME, 
								"Plug-In assembly could not be loaded, see exception", ex);
						}

						if (assembly != null)
						{
							try
							{
								// CreateInstance returns null for an unknown type name. A type
								// that is not an INorlanorPlugIn throws on the cast and is logged.
								plugIn = (INorlanorPlugIn) assembly.CreateInstance(plugInTypeInfo.TypeName);
							}
							catch (Exception exc)
							{
								plugIn = null;
								LogManager.Log(LogLevel.ERROR, LOGGER_NAME,
									string.Format("Cannot load Plug-In with key[{0}].", plugInTypeInfo.PlugInKey), exc);
							}

							if (plugIn != null)
							{
								// When a key repeats, the later instance is dropped with a
								// warning.
								if (_plugInDictionary.ContainsKey(plugInTypeInfo.PlugInKey))
									LogManager.Log(LogLevel.WARN, LOGGER_NAME,
										string.Format("Duplicated Plug-In Key[{0}].", plugInTypeInfo.PlugInKey));
								else
									_plugInDictionary.Add(plugInTypeInfo.PlugInKey, plugIn);
							}
						}
					}
					else
						LogManager.Log(LogLevel.WARN, LOGGER_NAME, 
							string.Format("Plug-In assembly[{0}] is not found",
							plugInTypeInfo.AssemblyName));

					count++;
				}

				//Step 2 - Configure plugs ins
				count = 0;
				while (count < currentPlugInTypeList.Count)
				{
					plugInTypeInfo = currentPlugInTypeList[count];
					if (_plugInDictionary.TryGetValue(plugInTypeInfo.PlugInKey, out plugIn))
					{
						StatusMessage(Norlanor.CultureManager.GetString("System.ConfiguringPlugInMsg"), plugInTypeInfo.PlugInKey);
						if (!plugIn.ConfigurePlugIn())
							LogManager.Log(LogLevel.WARN, LOGGER_NAME, 
								string.Format("Unable to configure Plug-In[{0}].",
								plugInTypeInfo.PlugInKey));
					}
					count++;
				}

				//Step 3 - Start all plug-ins who flag was set to true
				count = 0;
				while (count < currentPlugInTypeList.Count)
				{
					plugInTypeInfo = currentPlugInTypeList[count];

					// Plug-ins with AutoStart false are configured but left for others to start.
					if ((plugInTypeInfo.AutoStart) 
						&& (_plugInDictionary.TryGetValue(plugInTypeInfo.PlugInKey, out plugIn)))
					{
						StatusMessage(Norlanor.CultureManager.GetString("System.StartingPlugInMsg"), plugInTypeInfo.PlugInKey);
						if (!plugIn.StartPlugIn())
							LogManager.Log(LogLevel.WARN, LOGGER_NAME, 
								string.Format("Failed to start Plug-In[{0}].",
								plugInTypeInfo.PlugInKey));
					}
					count++;
				}
			}
		}

		/// <summary>
		/// Does nothing when no splash exists or it is already hidden.
		/// </summary>
		public void HideSplash()
		{
			if (_splash == null)
				return;

			if (!_splash.Visible)
				return;

			_splash.Hide();
		}

		/// <summary>
		/// The splash is brought back so the closing steps can show progress. ApplicationClosing is
		/// raised while the plug-ins are still running. Logging is shut down only after the last
		/// StatusMessage, because StatusMessage writes to the log.
		/// </summary>
		public void ShutDownApplication()
		{
			StatusMessage(Norlanor.CultureManager.GetString("System.ClosingAppMsg"), string.Empty);

			// never shut down without allowing splash to
			// finish being first displayed
			if (null != _splash && !_splash.IsDisposed)
			{
				_splash.Show();
				_splash.BringToFront();
				_splash.Refresh();
			}

			StatusMessage(Norlanor.CultureManager.GetString("System.ClosingAppMsg"), Norlanor.CultureManager.GetString("System.ClearingScreenCacheMsg"));
			if (ApplicationClosing != null)
				ApplicationClosing(this, new EventArgs());

			StatusMessage(Norlanor.CultureManager.GetString("System.ClosingAppMsg"), Norlanor.CultureManager.GetString("System.ShuttingDownPluginsMsg"));
			foreach (INorlanorPlugIn plugIn in _plugInDictionary.Values)
			{
				if (plugIn != null)
				{
					// Only Dispose is wrapped in a try; an exception from StopPlugIn leaves this
					// method.
					plugIn.StopPlugIn();

					//Shut-down resources consumed by plug-ins, if any
					if (plugIn is IDisposable)
					{
						try
						{
							((IDisposable) plugIn).Dispose();
						}
						catch (Exception ex)
						{
							LogManager.Log(LogLevel.ERROR, LOGGER_NAME,
								string.Format("Error disposing Plug-In[{0}]. see exception", plugIn.GetType().FullName), ex);
						}
					}
				}
			}
			_plugInDictionary.Clear();

			StatusMessage(Norlanor.CultureManager.GetString("System.ClosingAppMsg"), Norlanor.CultureManager.GetString("System.ShuttingDownMgrsMsg"));

			if (_userSettingsManager != null)
				_userSettingsManager.Dispose();
			_userSettingsManager = null;

			if (_themeManager != null)
				_themeManager.Dispose();
			_themeManager = null;

			// The environment manager is dropped without being disposed.
			_environmentManager = null;

			if (_workflowManager != null)
				_workflowManager.Dispose();
			_workflowManager = null;

			// Reading through the property creates a device manager if none exists, so
			// _deviceManager is not null for the Dispose call below.
			this.DeviceManager.TASKBAR_Show();
			_deviceManager.Dispose();
			_deviceManager = null;

			LogManager.ShutDown();

			Application.Exit();
		}

		/// <summary>
		/// Lower-cases the key before the lookup and returns null when no plug-in matches; a null
		/// key throws from ToLower.
		/// </summary>
		public INorlanorPlugIn GetPlugIn(string plugInKey)
		{
			INorlanorPlugIn retVal;

			if (_plugInDictionary.TryGetValue(plugInKey.ToLower(), out retVal))
				return retVal;

			return null;
		}

	}

}
