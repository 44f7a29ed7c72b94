/*
 * Represents one launcher entry built from a registry key and starts or re-activates the program
 * it describes. The constructor reads the key's values, gives survey-core entries an emulation
 * token on desktop, and can replace the display names with localized ones from a resource
 * assembly. Launch checks the login and internet requirements, then runs RunApplication on a
 * thread-pool thread. That method either hands off to SurveyCoreLauncher, shows a form from a DLL
 * on its own UI thread, brings an already running process forward, or starts a new process and
 * waits for its window. The fields processId, dllExecutor and launchInProgress carry state between
 * launches, and CompareTo orders entries for display.
 */
using System;
using System.Globalization;
using Microsoft.Win32;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Threading;
using System.Resources;
using Brimeto.LandSurveyMobile.Common;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Entries sort by Index and then by DisplayName, so a list of them can be ordered for the
    /// launcher through IComparable.
    /// </summary>
    public class RegisteredApplicationEntry : IComparable<RegisteredApplicationEntry>
    {
        /// <summary>
        /// Show commands passed to NativeMethods.ShowWindow: restore is used on the desktop and
        /// maximize on other device models.
        /// </summary>
        private const int SW_RESTORE = 9;
        private const int SW_SHOWMAXIMIZED = 3;

        public string Name { get; private set; }
        public string DisplayName { get; private set; }
        public bool IsVisible { get; set; }
        public string ShortName { get; private set; }
        public string ExecutablePath { get; private set; }
        public string WorkingDirectory { get; private set; }
        public string Arguments { get; private set; }
        public string LauncherResourceAssembly { get; private set; }
        public string IconPrefix { get; private set; }
        public string SurveyCoreLaunch { get; private set; }
        /// <summary>
        /// Guid.Empty when the key has no ProductGuid value; the Id is passed to
        /// SurveyCoreLauncher.
        /// </summary>
        public Guid Id { get; private set; }       
        public bool LoginRequired { get; private set; }
        public bool InternetRequired { get; private set; }
        public bool InstrumentRequired { get; private set; }
        /// <summary>
        /// Choosing the survey-core path in RunApplication, and defaulting InstrumentRequired to
        /// true in the registry constructor.
        /// </summary>
        public bool IsSurveyCoreApp
        {
            get
            {
                return !String.IsNullOrEmpty(SurveyCoreLaunch);
            }
        }

        /// <summary>
        /// Sort key for CompareTo; Single.MaxValue places entries without a usable LauncherPosition
        /// after all positioned ones.
        /// </summary>
        public float Index { get; set; }
        /// <summary>
        /// Set while RunApplication works so a second launch request for this entry is ignored
        /// until the first finishes.
        /// </summary>
        public bool launchInProgress;

        /// <summary>
        /// Id of the last process this entry started; -1 means none, and RunningProcess treats -1
        /// as not running.
        /// </summary>
        protected int processId;
        /// <summary>
        /// Created on the first launch of a ".dll" path and reused afterwards, so the same form
        /// thread is brought back instead of a new one.
        /// </summary>
        private RegisteredDllDisplayer dllExecutor;

        /// <summary>
        /// Leaves Name, DisplayName, ShortName, ExecutablePath and the other string properties
        /// null; only the defaults below are set.
        /// </summary>
        public RegisteredApplicationEntry()
        {
            IconPrefix = "Launcher";
            Index = Single.MaxValue;
            processId = -1;
            dllExecutor = null;
            launchInProgress = false;
            IsVisible = true;
        }

        public RegisteredApplicationEntry( RegistryKey key,
                                           string name,
                                           string displayName,
                                           string shortName,
                                           string app,
                                           string launcherCmdLine )
        {
            IconPrefix = "Launcher";
            Index = Single.MaxValue;
            Name = name;
            DisplayName = displayName;
            ShortName = shortName;
            ExecutablePath = app;
            processId = -1;
            dllExecutor = null;
            launchInProgress = false;
            IsVisible = true;

            // A non-empty ProductGuid that is not valid GUID text makes the Guid constructor
            // throw, and nothing here catches it.
            string idStr = key.GetValue("ProductGuid", String.Empty) as string;
            if (String.IsNullOrEmpty(idStr))
            {
                Id = Guid.Empty;
            }
            else
            {
                Id = new Guid(idStr);
            }

            WorkingDirectory = key.GetValue("WorkingDirectory", "") as string;
            Arguments = key.GetValue("arguments", "") as string;
            // Only the exact lowercase string "true" sets a flag; "True", or a value stored as a
            // number (which `as string` turns into null), gives false.
            LoginRequired = ((key.GetValue("loginRequired", "false") as string) == "true");
            InternetRequired = ((key.GetValue("internetRequired", "false") as string) == "true");
            // Unlike the lines around it, this is a direct cast, so a non-string SurveyCoreLaunch
            // value throws InvalidCastException.
            SurveyCoreLaunch = (string)key.GetValue("SurveyCoreLaunch", "");
            // Must run after SurveyCoreLaunch is read, because IsSurveyCoreApp decides the
            // default: a survey-core entry with no InstrumentRequired value counts as needing an
            // instrument.
            InstrumentRequired = ((key.GetValue("InstrumentRequired", IsSurveyCoreApp ? "true" : "false") as string) == "true");


            // Parsed with the invariant culture, so "2.5" gives 2.5 on any device locale; a
            // missing or unparsable value leaves Index at Single.MaxValue.
            string sVal = key.GetValue("LauncherPosition", "") as string;
            if (String.IsNullOrEmpty(sVal))
            {
                Index = Single.MaxValue;
            }
            else
            {
                try
                {
                    Index = Convert.ToSingle(sVal, CultureInfo.InvariantCulture);
                }
                catch
                {
                    Index = Single.MaxValue;
                }
            }

            #region Emulator mode handler
            // On the desktop, survey-core entries get a device token appended to their arguments,
            // chosen from the Emulator registry key.
            if (MobileDeviceProperties.DeviceModel == DeviceModel.Desktop)
            {
                if (IsSurveyCoreApp)
                {

                    String emulationMode;
                    // Tablet71G is used when the Emulator key is absent or has no Mode; Enum.Parse
                    // ignores case but throws on a name that is not a DeviceModel.
                    DeviceModel mode = DeviceModel.Tablet71G;
                    RegistryKey ekey = Registry.CurrentUser.OpenSubKey(VersionRegistry.VersionSpecific_BrimetoMobileKey() + @"\Applications\Emulator");
                    if (ekey != null)
                    {
                        mode = (DeviceModel)Enum.Parse(typeof(DeviceModel),
                                                       (String)ekey.GetValue("Mode", mode.ToString()),
                                                       true);
                    }

                    // Maps the device model to the token added to the command line; any model not
                    // listed falls to "tablet71g".
                    switch (mode)
                    {
                        case DeviceModel.TCU: emulationMode = "tcu"; break;
                        case DeviceModel.TCU3: emulationMode = "tcu flatwhiteII"; break;
                        case DeviceModel.TSC2: emulationMode = "tsc2"; break;
                        case DeviceModel.TSC3: emulationMode = "tsc3"; break;
                        case DeviceModel.Nomad: emulationMode = "nomad"; break;
                        case DeviceModel.M3: emulationMode = "m3"; break;
                        case DeviceModel.S3CU: emulationMode = "s3cu"; break;
                        case DeviceModel.GeoExplorer: emulationMode = "GeoExplorer"; break;
                        case DeviceModel.Slate41G: emulationMode = "slate41g"; break;
                        case DeviceModel.YumaTablet: emulationMode = "tabletpc"; break;
                        case DeviceModel.Tablet71G:
                        default: emulationMode = "tablet71g"; break;
                    }

                    // With no "arguments" value, launcherCmdLine becomes the base: for base "x"
                    // and mode TSC3 the result is "x tsc3".
                    if (String.IsNullOrEmpty(Arguments))
                    {
                        Arguments = launcherCmdLine;
                    }
                    Arguments += " " + emulationMode;
                }
            }
            #endregion

            // A non-empty iconPrefix value replaces the default "Launcher".
            String iconPrefix = key.GetValue("iconPrefix", String.Empty) as String;
            if (!String.IsNullOrEmpty(iconPrefix))
            {
                IconPrefix = iconPrefix;
            }

            String lra = key.GetValue("lra", String.Empty) as String;
            if (!String.IsNullOrEmpty(lra))
            {
                // Check if we have been give a relative path
                if (String.IsNullOrEmpty(Path.GetDirectoryName(lra)))
                {
                    // GetCallingAssembly is the assembly that invoked this constructor, so a bare
                    // file name is resolved against that assembly's folder.
                    String execDirectory = Path.GetDirectoryName(Assembly.GetCallingAssembly().GetCorrectedAssemblyPath());
                    LauncherResourceAssembly = Path.Combine(execDirectory, lra);
                }
                else
                {
                    LauncherResourceAssembly = lra;
                }

                // Runs last so localized names from the resource assembly override the display and
                // short names passed in.
                DetermineLraNames();
            }
        }

        /// <summary>
        /// Loads LauncherResourceAssembly and, for each type named "Resources", reads
        /// "&lt;culture&gt;_FullName" and "&lt;culture&gt;_ShortName", falling back to
        /// "Default_FullName" and "Default_ShortName". For culture "en-US" the keys are
        /// "en_US_FullName" and "en_US_ShortName". Any exception is swallowed, so the names given
        /// to the constructor remain.
        /// </summary>
        protected void DetermineLraNames()
        {
            ResourceManager resourceMan = null;
            try
            {
                // First try to find a localized resource for the currently selected language
                Assembly asm = Assembly.LoadFrom(LauncherResourceAssembly);
                if (asm != null)
                {
                    Type[] asmTypes = asm.GetTypes();
                    for (int i = 0; i < asmTypes.Length; ++i)
                    {
                        Type type = asmTypes[i];
                        // Every type named "Resources" is processed, so a later match in the type
                        // list overwrites names set by an earlier one.
                        if (type.Name == "Resources")
                        {
                            resourceMan = new ResourceManager(type.FullName, asm);
                            if (resourceMan != null)
                            {
                                String prefix = LanguageSetting.Culture.Replace('-', '_');

                                // Get the localized names
                                string localizedFullNameKey = String.Format("{0}_FullName", prefix);
                                String name = resourceMan.GetObject(localizedFullNameKey) as String;
                                if (!String.IsNullOrEmpty(name))
                                {
                                    DisplayName = name;
                                }
                                else
                                {
                                    name = resourceMan.GetObject("Default_FullName") as String;
                                    if (!String.IsNullOrEmpty(name))
                                    {
                                        DisplayName = name;
                                    }
                                }

                                string localizedShortNameKey = String.Format("{0}_ShortName", prefix);
                                String sName = resourceMan.GetObject(localizedShortNameKey) as String;
                                if (!String.IsNullOrEmpty(sName))
                                {
                                    ShortName = sName;
                                }
                                else
                                {
                                    sName = resourceMan.GetObject("Default_ShortName") as String;
                                    if (!String.IsNullOrEmpty(sName))
                                    {
                                        ShortName = sName;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {

            }
            finally
            {
                if (resourceMan != null)
                {
                    resourceMan.ReleaseAllResources();
                }
            }
        }

        /// <summary>
        /// Orders by Index, then by DisplayName using culture-sensitive string comparison: an entry
        /// with Index 1 sorts before one with Single.MaxValue, and two entries with equal Index
        /// sort alphabetically.
        /// </summary>
        public int CompareTo(RegisteredApplicationEntry rae)
        {
            int retVal = this.Index.CompareTo(rae.Index);

            if (retVal == 0)
            {
                retVal = this.DisplayName.CompareTo(rae.DisplayName);
            }

            return retVal;
        }

        /// <summary>
        /// Returns silently when login or internet access is required but missing; otherwise it
        /// queues RunApplication and returns at once, so callers do not block on the start-up.
        /// </summary>
        public virtual void Launch(bool loggedIn)
        {
            if (LoginRequired == true && !loggedIn)
            {
                return;
            }
            if ((InternetRequired == true) && !NetworkPerformance.IsInternetConnected)
            {
                return;
            }
            ThreadPool.QueueUserWorkItem(new WaitCallback(RunApplication), null);
        }

        /// <summary>
        /// Runs on a thread-pool thread. Does nothing for an empty ExecutablePath or while another
        /// launch of this entry is in progress. Any exception escaping the inner steps is logged
        /// and clears the in-progress flag.
        /// </summary>
        protected void RunApplication(object stateInfo)
        {
            try
            {
                if (!String.IsNullOrEmpty(ExecutablePath))
                {
                    if (!launchInProgress)
                    {
                        launchInProgress = true;



                        if (IsSurveyCoreApp)
                        {
                            // Survey-core entries are handed to SurveyCoreLauncher with the
                            // product Id and the final arguments, including any emulation token.
                            SurveyCoreLauncher launcher = new SurveyCoreLauncher(Id, Arguments);
                            launcher.Launch(true);


                        }
                        else
                        {
                            // The match is case-sensitive, so only paths ending in lowercase
                            // ".dll" are shown in-process as a form.
                            if (ExecutablePath.EndsWith(RegisteredDllDisplayer.Extension))
                            {
                                if (dllExecutor == null)
                                {
                                    dllExecutor = new RegisteredDllDisplayer(ExecutablePath);
                                }

                                // The early return skips the common flag reset below, so the flag
                                // is cleared here.
                                dllExecutor.DisplayForm();

                                launchInProgress = false;

                                return;
                            }

                            // Only a process this entry started earlier is found; one started some
                            // other way is not detected, and a new one is launched.
                            Process p = RunningProcess;

                            if (p != null)
                            {
                                // An ArgumentException from the window calls falls through to
                                // starting a new process instead of returning.
                                try
                                {
                                    NativeMethods.ShowWindow(p.MainWindowHandle, MobileDeviceProperties.DeviceModel == DeviceModel.Desktop ? SW_RESTORE : SW_SHOWMAXIMIZED);
                                    // Up to ten attempts 200 ms apart, about two seconds, since
                                    // SetForegroundWindow can fail while another window holds the
                                    // foreground.
                                    for (int i = 0; i < 10; ++i)
                                    {
                                        if (NativeMethods.SetForegroundWindow(p.MainWindowHandle))
                                        {
                                            break;
                                        }
                                        Thread.Sleep(200);
                                    }

                                    launchInProgress = false;

                                    return;
                                }
                                catch (ArgumentException)
                                {
                                }
                            }

                            try
                            {
                                p = new Process();
                                p.StartInfo.FileName = ExecutablePath;
                                p.StartInfo.Arguments = Arguments;
                                // Shell execution lets ExecutablePath be any file the shell can
                                // open, not only an executable.
                                p.StartInfo.UseShellExecute = true;

                                if (!String.IsNullOrEmpty(WorkingDirectory))
                                {
                                    p.StartInfo.WorkingDirectory = WorkingDirectory;
                                }

                                p.Start();

                                // Stored so the next Launch can find this process through
                                // RunningProcess and bring it forward instead of starting another.
                                processId = p.Id;

                                try
                                {
                                    // Polls every 200 ms for up to 15 seconds until the process
                                    // shows a main window or exits; Refresh is needed because
                                    // Process caches MainWindowHandle.
                                    Int64 launchExpiresTime = LinearTime.Milliseconds + (15 * 1000);
                                    while (!p.HasExited &&
                                           p.MainWindowHandle == IntPtr.Zero &&
                                           LinearTime.Milliseconds < launchExpiresTime)
                                    {
                                        Thread.Sleep(200);
                                        p.Refresh();
                                    }

                                    // If no window appeared in time, the process keeps running but
                                    // is not shown or brought forward.
                                    if (p.MainWindowHandle != IntPtr.Zero)
                                    {
                                        NativeMethods.ShowWindow(p.MainWindowHandle, MobileDeviceProperties.DeviceModel == DeviceModel.Desktop ? SW_RESTORE : SW_SHOWMAXIMIZED);
                                        NativeMethods.SetForegroundWindow(p.MainWindowHandle);
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }

                        // Clears the flag after the survey-core path and after the new-process
                        // path, whether or not the start succeeded.
                        launchInProgress = false;
                    }
                }
            }
            catch (Exception e)
            {
                // Only the message is logged, and the launch flag is cleared so later launches work.
                launchInProgress = false;
                LoggingClient.Log(Severity.Error, e.Message);
            }
        }

        /// <summary>
        /// Get the process currently holding this executable
        /// </summary>
        protected Process RunningProcess
        {
            // GetProcessById throws ArgumentException for an id no longer running; that case, an
            // exited process and one without a main window all give null.
            get
            {
                if (processId != -1)
                {
                    try
                    {
                        Process p = Process.GetProcessById(processId);
                        if (p != null && !p.HasExited && p.MainWindowHandle != IntPtr.Zero)
                        {
                            return p;
                        }
                    }
                    catch (ArgumentException)
                    {
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Determine if an application associated with this
        /// object is running.
        /// </summary>
        public bool Running
        {
            // Also true while a DLL form is visible, so both kinds of entry report their running
            // state through the same property.
            get
            {
                return ( RunningProcess != null ) ||
                       ( ( dllExecutor != null ) && dllExecutor.Displayed );
            }
        }

        public override string ToString()
        {
            // For DisplayName "Survey" and Index 2.5 this gives "Name=Survey, Index=2.50".
            return String.Format("Name={0}, Index={1:F2}", DisplayName, Index);
        }

        #region RegisteredDllManager
        /// <summary>
        /// Hosts a form created from a DLL on a dedicated thread with its own message loop, so the
        /// form stays responsive regardless of the launching thread.
        /// </summary>
        internal class RegisteredDllDisplayer
        {
            private Thread thread = null;
            private Form mainWnd = null;
            private String dllPath = "";
            public const String Extension = ".dll";

            public RegisteredDllDisplayer( String dll )
            {
                dllPath = dll;
                thread = null;
            }

            /// <summary>
            /// The first call starts the form thread. Later calls, once the form exists, make it
            /// visible and restore it through the Invoke helpers, because the form belongs to the
            /// other thread. A call made after the thread starts but before the form is assigned
            /// does nothing.
            /// </summary>
            public void DisplayForm()
            {
                if (thread != null)
                {
                    if (mainWnd != null)
                    {
                        if (!mainWnd.InvokeGetVisible())
                        {
                            mainWnd.InvokeSetVisible(true);
                        }

                        IntPtr hWnd = mainWnd.InvokeGetHandle();
                        if (hWnd != IntPtr.Zero)
                        {
                            NativeMethods.ShowWindow(hWnd, SW_RESTORE);
                            NativeMethods.SetForegroundWindow(hWnd);
                        }
                    }
                }
                else
                {
                    thread = new Thread(ThreadMain);
                    thread.Start();
                }
            }

            /// <summary>
            /// True only while the thread is alive, the form exists and the form reports itself
            /// visible.
            /// </summary>
            public bool Displayed
            {
                get
                {
                    return (thread != null) &&
                           (mainWnd != null) &&
                           mainWnd.InvokeGetVisible();
                }
            }

            /// <summary>
            /// Creates the DLL's "DllMainForm" type and runs a message loop until it closes. The
            /// finally block disposes the form and clears both fields, so the next DisplayForm
            /// starts a fresh thread and form.
            /// </summary>
            private void ThreadMain()
            {
                try
                {
                    mainWnd = ReflectionMethods.CreateInstanceFromAssemblyPath(dllPath, "DllMainForm") as Form;
                    Application.Run(mainWnd);
                }
                catch (Exception e)
                {
                    // Errors from creating or running the form are logged with the DLL path rather
                    // than reaching the caller.
                    LoggingClient.Log(Severity.Error, "Exception launching \"" + dllPath + "\":" + Environment.NewLine + e.Message);
                }
                finally
                {
                    if ((mainWnd != null) &&
                        !mainWnd.IsDisposed)
                    {
                        mainWnd.Dispose();
                    }
                    mainWnd = null;
                    thread = null;
                }
            }
        }
        #endregion
    }
}
