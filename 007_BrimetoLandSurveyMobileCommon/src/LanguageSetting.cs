/*
 * Works out the user interface language and culture from the registry once, the first time the
 * class is used, and builds paths to language-specific satellite assemblies from the language.
 * Each setting starts from a built-in default. A machine-wide value under the local machine key
 * replaces that default, and a per-user value under the current user key replaces both. The
 * winning value is then written back under the current user key, so later reads find it there.
 */
using System.IO;
using System.Reflection;
using Microsoft.Win32;


namespace Brimeto.LandSurveyMobile.Common
{
    public static class LanguageSetting
    {
        /// <summary>
        /// Both lookups finish before any property or AssemblyPath can be used, so Language is set
        /// before it is concatenated into a path.
        /// </summary>
        static LanguageSetting()
        {
            QueryCurrentLanguage();
            QueryCurrentCulture();
        }

        static string language;
        static string culture;

        public static string Language
        {
            get { return language; }
        }

        public static string Culture
        {
            get { return culture; }
        }

        /// <summary>
        /// For example, with Language "English" and assembly Survey.dll, this gives
        /// English.Survey.dll in &lt;directory&gt;. The directory is the assembly's own folder unless
        /// overrideDirectory is non-empty.
        /// </summary>
        public static string AssemblyPath(Assembly assembly, string overrideDirectory)
        {
            string directory = Path.GetDirectoryName(assembly.GetCorrectedAssemblyPath());
            // ManifestModule.Name carries the extension, so it is removed here and ".dll" is added
            // back after the language prefix.
            string assemblyName = Path.GetFileNameWithoutExtension(assembly.ManifestModule.Name);

            string languageName = Language + "." + assemblyName;
            if (!string.IsNullOrEmpty(overrideDirectory))
                directory = overrideDirectory;
            return Path.Combine(directory, languageName + ".dll");
        }
        private static void QueryCurrentLanguage()
        {
            // OpenSubKey returns null when the machine key is absent, which leaves the "English"
            // default in place.
            using (RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey()))
            {
                const string defaultLanguage = "English";
                if (key != null)
                {
                    language = key.GetValue("DefaultLanguage", defaultLanguage) as string;
                    key.Close();
                }
                else
                    language = defaultLanguage;
            }
            // CreateSubKey opens the user key or creates it if it is missing, so SetValue always
            // has a key to write to.
            using (RegistryKey key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey()))
            {
                language = key.GetValue("DefaultLanguage", language) as string;
                key.SetValue("DefaultLanguage", language);
                key.Close();
            }
        }

        /// <summary>
        /// Follows the same three-level order as QueryCurrentLanguage, with "en" as the default and
        /// DefaultCulture as the value name.
        /// </summary>
        private static void QueryCurrentCulture()
        {
            using (RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey()))
            {
                const string defaultCulture = "en";
                if (key != null)
                {
                    culture = key.GetValue("DefaultCulture", defaultCulture) as string;
                    key.Close();
                }
                else
                    culture = defaultCulture;
            }
            using (RegistryKey key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey()))
            {
                culture = key.GetValue("DefaultCulture", culture) as string;
                key.SetValue("DefaultCulture", culture);
                key.Close();
            }
        }
    }
}
