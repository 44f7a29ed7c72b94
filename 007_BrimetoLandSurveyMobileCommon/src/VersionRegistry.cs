/*
 * Builds the registry key paths under HKLM Software\Brimeto for the Access, General Survey and
 * Mobile settings, computing them once and caching them in static fields. On a desktop device
 * model with no tablet override set, every path is nested inside an emulator-specific subkey;
 * otherwise the plain device paths are used. Each public accessor runs the lazy initialisation
 * before returning its cached value.
 */
using Microsoft.Win32;
using Brimeto.Framework.Common;
 
namespace Brimeto.LandSurveyMobile.Common
{
    public static class VersionRegistry
    {
        /// <summary>
        /// Set only after all three paths are assigned; once true, later changes to the device
        /// model or override values are not picked up.
        /// </summary>
        private static bool haveInialisedCachedValues = false;
        private static string cached_EmulatorVersionSubKey;
        private static string cached_BrimetoAccessKey;
        private static string cached_BrimetoGeneralSurveyKey;
        private static string cached_BrimetoMobileKey;

        /// <summary>
        /// Returns true when either YumaOverride or Tablet71G_Override equals 1; a missing key or
        /// missing values give false. The values are cast to int, so they are expected as DWORDs.
        /// </summary>
        private static bool TabletOverride()
        {
            RegistryKey hkey = Registry.LocalMachine.OpenSubKey("Software\\Brimeto\\Brimeto Access");
            if (hkey != null)
            {
                object yumaOverride = hkey.GetValue("YumaOverride");
                object tabletOverride = hkey.GetValue("Tablet71G_Override");
                hkey.Close();
                if (yumaOverride != null)
                {
                    if ((int)yumaOverride == 1)
                        return true;
                }
                if (tabletOverride != null)
                {
                    if ((int)tabletOverride == 1)
                        return true;
                }
            }

            return false;
        }

        private static void EnsureCachedValuesInitialised()
        {
            if (!haveInialisedCachedValues)
            {             
                cached_EmulatorVersionSubKey = "";
                if (MobileDeviceProperties.DeviceModel == DeviceModel.Desktop)
                {
                    if (!TabletOverride())
                    {
                        // For a suffix S the subkey becomes "\Brimeto Access Emulator 2013.00S",
                        // and it is inserted after "Software\Brimeto" in all three paths.
                        string yumaemulator = "2013.00" + BrandingConfig.EmulatorVersionSuffix;
                        cached_EmulatorVersionSubKey = "\\Brimeto Access Emulator " + yumaemulator;
                    }
                }

                if (cached_EmulatorVersionSubKey.Length > 0)
                {
                    cached_BrimetoAccessKey = "Software\\Brimeto" + cached_EmulatorVersionSubKey + "\\Brimeto Access";
                    cached_BrimetoGeneralSurveyKey = "Software\\Brimeto" + cached_EmulatorVersionSubKey + "\\General Survey";
                    cached_BrimetoMobileKey = "Software\\Brimeto" + cached_EmulatorVersionSubKey + "\\Brimeto Mobile";
                }
                else
                {
                    cached_BrimetoAccessKey = "Software\\Brimeto\\Brimeto Access";
                    cached_BrimetoGeneralSurveyKey = "Software\\Brimeto\\General Survey";
                    // Unlike the emulator case, the Mobile key sits directly under Software rather
                    // than under Software\Brimeto.
                    cached_BrimetoMobileKey = "Software\\Brimeto Mobile";
                }
                haveInialisedCachedValues = true;
            }
        }

        public static string VersionSpecific_BrimetoAccessKey()
        {
            EnsureCachedValuesInitialised();
            return cached_BrimetoAccessKey;
        }

        public static string VersionSpecific_BrimetoGeneralSurveyKey()
        {
            EnsureCachedValuesInitialised();
            return cached_BrimetoGeneralSurveyKey;
        }

        public static string VersionSpecific_BrimetoMobileKey()
        {
            EnsureCachedValuesInitialised();
            return cached_BrimetoMobileKey;
        }
    }
}
