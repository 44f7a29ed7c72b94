using System;
using System.Collections.Generic;
using System.Reflection;

namespace Brimeto.LandSurveyMobile.Common
{
    public class TranslationManagerBase
    {

        private object localisedInstance = null;

        private static Dictionary<string, TranslationManagerBase> translationMgrList = new Dictionary<string, TranslationManagerBase>();

        private static TranslationManagerBase applicationTranslationManager = null;

        #region  Construction & Initialisation

        public TranslationManagerBase()
        {
        }

        #endregion
        
        #region ITranslationManager Tokens

        /// <summary>AbandonChanges token</summary>
        public string AbandonChanges { get { return Lookup("AbandonChanges", "Abandon changes?"); } }

        /// <summary>Yes token</summary>
        public string Yes { get { return Lookup("Yes", "Yes"); } }
        /// <summary>No token</summary>
        public string No { get { return Lookup("No", "No"); } }

        /// <summary>Accept token</summary>
        public string SoftkeyAccept { get { return Lookup("SoftkeyAccept", "Accept"); } }
        /// <summary>Back token</summary>
        public string SoftkeyBack { get { return Lookup("SoftkeyBack", "Back"); } }
        /// <summary>Cancel token</summary>
        public string SoftkeyCancel { get { return Lookup("SoftkeyCancel", "Cancel"); } }
        /// <summary>Close token</summary>
        public string SoftkeyClose { get { return Lookup("SoftkeyClose", "Close"); } }
        /// <summary>Connect token</summary>
        public string SoftkeyConnect { get { return Lookup("SoftkeyConnect", "Connect"); } }
        /// <summary>Disconnect token</summary>
        public string SoftkeyDisconnect { get { return Lookup("SoftkeyDisconnect", "Disconnect"); } }
        /// <summary>Export token</summary>
        public string SoftkeyExport { get { return Lookup("SoftkeyExport", "Export"); } }
        /// <summary>Finish token</summary>
        public string SoftkeyFinish { get { return Lookup("SoftkeyFinish", "Finish"); } }
        /// <summary>Measure token</summary>
        public string SoftkeyMeasure { get { return Lookup("SoftkeyMeasure", "Measure"); } }
        /// <summary>Next token</summary>
        public string SoftkeyNext { get { return Lookup("SoftkeyNext", "Next"); } }
        /// <summary>OK token</summary>
        public string SoftkeyOk { get { return Lookup("SoftkeyOk", "OK"); } }
        /// <summary>Start token</summary>
        public string SoftkeyStart { get { return Lookup("SoftkeyStart", "Start"); } }
        /// <summary>Stop token</summary>
        public string SoftkeyStop { get { return Lookup("SoftkeyStop", "Stop"); } }

        /// <summary>Error token</summary>
        public string Error { get { return Lookup("Error", "Error"); } }


        /// <summary>Shutting down PROCESSNAME token</summary>
        public string ShuttingDown { get { return Lookup("ShuttingDown", "Shutting down {0}"); } }

        /// <summary>Failed to launch IE token</summary>
        public string FailedToLaunchIEToViewHelp { get { return Lookup("FailedToLaunchIEToViewHelp", "Failed to launch Internet Explorer to view Help."); } }

        /// <summary>Unable to run message</summary>
        public string UnableToRun { get { return Lookup("UnableToRun", "Unable to run"); } }

        /// <summary>Help file not found</summary>
        public string HelpFileNotFound { get { return Lookup("HelpFileNotFound", "Help file not found - language pack installation may be required."); } }


        #region Licensing Tokens

        /// <summary>Corrupt device clock</summary>
        public string CorruptedDeviceClock { get { return Lookup("CorruptedDeviceClock", "Corrupted device clock."); } }
        /// <summary>License failure</summary>
        public string LicenseFailurePleaseReset { get { return Lookup("LicenseFailurePleaseReset", "License failure.  Please reset your controller."); } }
        /// <summary>License file missing</summary>
        public string LicenseFileMissingDownload { get { return Lookup("LicenseFileMissingDownload", "License file is missing."); } }
        /// <summary>License invalid serial</summary>
        public string LicenseInvalidSerial { get { return Lookup("LicenseInvalidSerial", "License file has a missing or incorrect serial."); } }
        /// <summary>License file corrupt</summary>
        public string LicenseCorrupt { get { return Lookup("LicenseCorrupt", "License file is corrupt."); } }
        /// <summary>License file tampered</summary>
        public string LicenseTampered { get { return Lookup("LicenseTampered", "License file has been edited."); } }
        /// <summary>License file unlicensed</summary>
        public string LicenseUnlicensed { get { return Lookup("LicenseUnlicensed", "This product is not licensed."); } }
        /// <summary>License file unknown</summary>
        public string LicenseUnknown { get { return Lookup("LicenseUnknown", "Unable to retrieve licensing information."); } }
        /// <summary>License file expired</summary>
        public string LicenseExpired { get { return Lookup("LicenseExpired", "This product license has expired."); } }
        /// <summary>License file pending</summary>
        public string LicensePending { get { return Lookup("LicensePending", "This products license period has not started yet."); } }
        /// <summary>License file unknown error</summary>
        public string UnknownError { get { return Lookup("UnknownError", "Unknown error"); } }

        /// <summary>License warranty missing</summary>
        public string LicenseWarrantyMissing { get { return Lookup("LicenseWarrantyMissing", "Software warranty information is missing."); } }

        /// <summary>License warranty expired</summary>
        public string LicenseWarrantyExpired { get { return Lookup("LicenseWarrantyExpired", "This application is not covered by the current software warranty."); } }

        /// <summary>Contact your local dealer for help</summary>
        public string ContactBrimetoDealer { get { return Lookup("ContactBrimetoDealer", "Contact your local Brimeto dealer for help."); } }

        /// <summary>Launcher about - license time extension instructions</summary>
        public string LauncherAboutLicenseDownloadInstructions { get { return Lookup("LauncherAboutLicenseDownloadInstructions", "Tap the Brimeto icon displayed in the top left corner of {0} main menu, select the About option, and then tap License to download a new license file now. Alternatively, install a new license file using {1}."); } }

        /// <summary>Launcher about - license time expiry</summary>
        public string LauncherAboutLicenseRenewInstructions { get { return Lookup("LauncherAboutLicenseRenewInstructions", "If you have recently renewed your license, install it using {0}, or if you have an internet connection in the field, from the {1} About screen."); } }


        #endregion

        #region  License login Tokens

        /// <summary>'Login not possible - internet connect failed'</summary>
        public string LoginNotPossibleInternetConnectFailed { get { return Lookup("LoginNotPossibleInternetConnectFailed", "Login not possible - Internet Connect failed."); } }

        /// <summary>'Login failure'</summary>
        public string LoginFailureCoz { get { return Lookup("LoginFailureCoz", "Login failure: {0}"); } }

        /// <summary>'Login Service has failed'</summary>
        public string TheLoginServiceHasFailed { get { return Lookup("TheLoginServiceHasFailed", "The Login service has failed."); } }

        /// <summary>'Unable to determine which login server to use'</summary>
        public string UnableToDetermineWhichLoginServerToUse { get { return Lookup("UnableToDetermineWhichLoginServerToUse", "Unable to determine which login server to use"); } }

        /// <summary>'Unable to determine organization'</summary>
        public string UnableToDetermineOrganisation { get { return Lookup("UnableToDetermineOrganisation", "Unable to determine organization"); } }

        /// <summary>'Device not registered'</summary>
        public string DeviceNotRegistered { get { return Lookup("DeviceNotRegistered", "Device not registered"); } }

        /// <summary>'The date is set incorrectly on this device'</summary>
        public string TheDateIsSetIncorrectlyOnThisDevice { get { return Lookup("TheDateIsSetIncorrectlyOnThisDevice", "The date is set incorrectly on this device"); } }

        /// <summary>'Login server problem. Contact support'</summary>
        public string LoginServerProblemContactSupport { get { return Lookup("LoginServerProblemContactSupport", "Login server problem. Contact Brimeto support"); } }

        /// <summary>'Login failed: no internet'</summary>
        public string LoginFailedInternet { get { return Lookup("LoginFailedInternet", "Login failed: No Internet"); } }

	    /// <summary>'Offline'</summary>
	    public string Offline { get { return Lookup("Offline", "Offline"); } }
	
        /// <summary>'Login Failed: incorrect username, organization or password			</summary>
        public string LoginFailedIncorrectLoginCredentials { get { return Lookup("LoginFailedIncorrectLoginCredentials", "Login failed: Incorrect username, organization or password"); } }

/// <summary>'Not logged in'</summary>
        public string NotLoggedIn { get { return Lookup("NotLoggedIn", "Not logged in"); } }

        /// <summary>'Logged in as {0}, no site selected'</summary>
        public string LoggedInAsUserNoSite { get { return Lookup("LoggedInAsUserNoSite", "Logged in as {0}, no site selected."); } }

        /// <summary>'Logged in as {0}, on site {1}'</summary>
        public string LoggedInAsUserOnSite { get { return Lookup("LoggedInAsUserOnSite", "Logged in as {0}, on site {1}"); } }

#endregion

        #region NumberFormat

        public string Units { get { return Lookup("Units", "Units"); } }
        public string Meters { get { return Lookup("Meters", "Meters"); } }
        public string Feet { get { return Lookup("Feet", "International feet"); } }
        public string USSurveyFeet { get { return Lookup("USSurveyFeet", "US survey feet"); } }
        public string QuadrantBearings { get { return Lookup("QuadrantBearings", "Quadrant bearings"); } }
        public string DDDdddddddd
        {
            get { return Lookup("DDDdddddddd", "DDD.dddddddd"); }
        }

        public string Ddmmss { get { return Lookup("Ddmmss", "DDD°MM'SS\""); } }
        public string Mils { get { return Lookup("Mils", "Mils"); } }
        public string Gons { get { return Lookup("Gons", "Gons"); } }

        public string Angle { get { return Lookup("Angle", "Angle"); } }
        public string Percent { get { return Lookup("Percent", "Percent"); } }
        public string RatioRiseRun { get { return Lookup("RatioRiseRun", "Ratio - Rise : Run"); } }
        public string RatioRunRise { get { return Lookup("RatioRunRise", "Ratio - Run : Rise"); } }

        public string Celsius { get { return Lookup("Celsius", "Celsius"); } }
        public string Fahrenheit { get { return Lookup("Fahrenheit", "Fahrenheit"); } }

        public string MilliBarHPa { get { return Lookup("MilliBarHPa", "Millibar"); } }
        public string InchMercury { get { return Lookup("InchMercury", "Inch mercury"); } }
        public string MillimeterMercury { get { return Lookup("MillimeterMercury", "Millimeter mercury"); } }

        public string SquareMetres { get { return Lookup("SquareMetres", "Square meters"); } }
        public string SquareMiles { get { return Lookup("SquareMiles", "Square miles"); } }
        public string SquareInternationalFeet { get { return Lookup("SquareInternationalFeet", "Square international feet"); } }
        public string SquareUSSurveyFeet { get { return Lookup("SquareUSSurveyFeet", "Square US survey feet"); } }
        public string Acres { get { return Lookup("Acres", "Acres"); } }
        public string Hectares { get { return Lookup("Hectares", "Hectares"); } }

        #endregion

        /// <summary>'Unable to determine Server URL'</summary>
        public string UnableToDetermineServerURL { get { return Lookup("UnableToDetermineServerURL", "Unable to determine server URL"); } }

        #endregion
        
        /// <summary>
        /// Loads the localisation file (DLL)
        /// </summary>
        private bool Initialise(Assembly executingAssembly)
        {
            // Cleared first so a failed load leaves the manager in the English fallback state
            // rather than keeping an earlier pack.
            localisedInstance = null;

            if (executingAssembly != null)
            {

                // LanguageOverrideDirectory lets a derived manager point the loader at another
                // folder; the base returns null.
                string languageDllPath = LanguageSetting.AssemblyPath(executingAssembly, LanguageOverrideDirectory);
            
                // The pack must provide a type named "LocalisedTranslationManager"; its public
                // properties are matched to token names by reflection.
                object obj = ReflectionMethods.CreateInstanceFromAssemblyPath(languageDllPath, "LocalisedTranslationManager");

                if (obj != null)
                {
                    localisedInstance = obj;
                }
            }

            // True only when a language pack instance was created.
            return (localisedInstance != null);
        }


        /// <summary>
        /// Figures out whether there's a localised string token to use.
        /// </summary>
        protected string Lookup(string tokenName, string defaultIfMissing)
        {
            object ti = localisedInstance;

            // With no language pack, only texts starting with "X_" are looked up on this instance,
            // so a token property of this class can supply them; every other text returns its
            // default unchanged.
            if (ti == null && defaultIfMissing.StartsWith(xCodePrefix))
            {
                ti = this; // Prototyping. Allow untranslated texts to be visible;
            }

            if (ti != null)
            {
                // Properties declared on the localised type itself are tried first, so its own
                // token wins over one it inherits from a base type of the same name.
                PropertyInfo prop = ti.GetType().GetProperty(tokenName, BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Instance);

                // The second search also covers inherited public properties, so a language pack
                // derived from another one still answers tokens it does not redeclare.
                if (prop == null)
                    prop = ti.GetType().GetProperty(tokenName, BindingFlags.Public | BindingFlags.Instance);

                if (prop != null)
                {
                    // A property that returns null or an empty string falls through to the default.
                    string result = Convert.ToString(prop.GetValue(ti, null));
                    if (!string.IsNullOrEmpty(result)) return result;
                }
            }

            // Reached when there is no localised instance, no matching property, or an empty
            // translation, so callers always get a non-null English text as long as the default is
            // not null.
            return defaultIfMissing;
        }

        /// <summary>
        /// Returns a small font size for small buttons
        /// </summary>
        public float MinimumFontSize 
        {
            get 
            {
                // The pack may supply font sizes as named properties; when it does, the value must
                // be a boxed float, since the unbox below throws for any other type, including a
                // boxed int or double.
                object obj = GetLocalisedMiscObject("MinimumFontSize");

                // Without a pack value the minimum size is 0.
                if (obj == null)
                    return 0;
                return (float)obj;
            }
        }

        /// <summary>
        /// Returns a default font size for reliably visible normal buttons. Use this size for high criticality softkeys.
        /// </summary>
        public float BigButtonFontSize 
        {
            get 
            {
                object obj = GetLocalisedMiscObject("BigButtonFontSize");

                // Tablets and desktops get 8, other devices 10.
                if (obj == null)
                    return (MobileDeviceProperties.IsTabletDevice || MobileDeviceProperties.DeviceModel == DeviceModel.Desktop)?8:10;
                    

                return (float)obj;
                
            }
        }
        /// <summary>
        /// Returns a default font size for small buttons. Expected normal use of buttons at this size is buttons with less criticality. 
        /// </summary>
        public float SmallButtonFontSize 
        {
            get 
            {
                object obj = GetLocalisedMiscObject("SmallButtonFontSize");

                // Tablets and desktops get 6, other devices 8, two points below the big button
                // size on each.
                if (obj == null)
                    return (MobileDeviceProperties.IsTabletDevice || MobileDeviceProperties.DeviceModel == DeviceModel.Desktop)?6:8;
                

                return (float)obj;
                
            }
        }

        /// <summary>
        /// Returns an object from the localisation dll
        /// </summary>
        public object GetLocalisedMiscObject(string name)
        {
            // Stays null when there is no pack or it has no property of that name, which the font
            // size getters treat as "use the default".
            object result = null;
            if (localisedInstance != null)
            {
                PropertyInfo prop = localisedInstance.GetType().GetProperty(name, BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Instance);

                if (prop == null)
                    prop = localisedInstance.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.Instance);

                if (prop != null)
                {
                    result = prop.GetValue(localisedInstance, null);
                }
            }

            return result;
        }

        /// <summary>
        /// Return the directory overriding the location of the localised DLL. 
        /// </summary>
        virtual protected string LanguageOverrideDirectory
        {
            get 
            {
                return null;
            }
        }

        #region public static functions

        public string TranslateText(string text)
        {
            // Only texts starting with "X_" are tokens; null, empty and other texts are returned
            // as given.
            if (!string.IsNullOrEmpty(text) && text.StartsWith(TranslationManagerBase.xCodePrefix))
            {
                string endCharacter = "";

                // A trailing colon is kept out of the token name and put back after translation,
                // so "X_Units:" looks up "Units" and yields "Units:".
                if (text.EndsWith(":"))
                {
                    endCharacter = ":";
                    text = text.Remove(text.LastIndexOf(":"), 1);   // strip [:]
                }

                // Translate string
                string token = text.Remove(0, 2);           // strip [X_]
                // The original marked text, with its colon removed, is the fallback, so an unknown
                // token shows as, for example, "X_Foo:" rather than vanishing.
                text = this.Lookup(token, text) + endCharacter;       // invoke lookup on token
            }

            return text;

        }

        /// <summary>
        /// Marks a text as a translation token, as in "X_Meters".
        /// </summary>
        private const string xCodePrefix = "X_";

        /// <summary>
        /// Implements the factory pattern. 
        /// 
        /// This method returns the TranslationManagerBase registered for the executing assembly.
        /// The TranslationManagerBase builds and returns the multi language string provided by a dll derived from 
        /// the assembly providing this class. If no localised dll is present then the baseclass implmentation of 
        /// translation manager is returned for use.
        /// 
        /// This function will register the given instance if none is present yet for the assembly
        /// 
        /// </summary>
        static protected TranslationManagerBase GetLocalisedTranslationManager(Assembly executingAssembly, TranslationManagerBase derivedTM)
        {

            // The registry is keyed by the assembly's code base, so each assembly registers at
            // most one manager and later calls for it get that first instance back whatever
            // derivedTM they pass.
            string key = executingAssembly.GetName().CodeBase;

            if (!translationMgrList.ContainsKey(key))
            {
                // Initialise runs only on first registration; it is never repeated for an
                // assembly, so installing a language pack afterwards has no effect on the cached
                // manager.
                derivedTM.Initialise(executingAssembly);

                // Register the translation manager found for this executing assembly
                translationMgrList.Add(key, derivedTM);

                // Only an assembly whose code base ends in ".exe" becomes the application manager;
                // if several executables register, the last one wins.
                if (key.EndsWith(".exe", StringComparison.InvariantCultureIgnoreCase))
                {
                    applicationTranslationManager = derivedTM; 
                }

                return derivedTM;
            }
            else
            {
                // Yes we have one for this assembly so rtn it.

                return translationMgrList[key] as TranslationManagerBase;
            }
        }

        /// <summary>
        /// Returns An instance of the applications localised TranslationManager.
        /// </summary>
        static public TranslationManagerBase ApplicationTranslationManager
        {
            get
            {
                // A fresh base instance is created on each call until an application manager is
                // registered; it has no localised instance, so it returns the built-in English
                // texts.
                if (applicationTranslationManager == null)
                {
                    // If we don't have one return a default implemenetation
                    return new TranslationManagerBase();
                }
                else
                {
                    // Else return the apps one
                    return applicationTranslationManager;
                }
            }
        }

        #endregion


    }
}
