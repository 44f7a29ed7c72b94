using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

namespace Norlanor
{
    /// <summary>
    /// Texts by key from the culture files in AppPath\cultures (one file per culture, named after
    /// it: en-US.xml). The culture of the system is loaded on first use, en-US when the system's
    /// has no file. Keys are matched without regard to case; an unknown key is returned as it is.
    /// </summary>
    public class CultureManager
    {
        private const string LOGGER_NAME = "Norlanor.CultureManager";
        private const string DEFAULT_CULTURE = "en-US";

        private static readonly object s_lock = new object();
        private static Dictionary<string, string> s_texts;
        private static CultureInfo s_cultureInfo;

        public static event CultureChangedEventHandler CultureChanged;

        internal CultureManager()
        {
        }

        public static CultureInfo CurrentCultureInfo
        {
            get
            {
                EnsureLoaded();
                return s_cultureInfo;
            }
        }

        public static string GetString(string key)
        {
            if (key == null)
                return null;

            EnsureLoaded();
            string text;
            if (s_texts.TryGetValue(key, out text))
                return text;
            return key;
        }

        public static string FormatObject(object value, string format)
        {
            return string.Format(CurrentCultureInfo, "{0:" + format + "}", value);
        }

        /// <summary>
        /// Loads the culture file of the given culture and makes it current, then tells the
        /// CultureChanged listeners. False (and nothing changes) when the file cannot be loaded.
        /// </summary>
        public static bool LoadCulture(string cultureName)
        {
            string file = NorlanorCore.Instance.EnvironmentManager.AppPath + "cultures" + Path.DirectorySeparatorChar + cultureName + ".xml";
            Culture culture = File.Exists(file) ? Culture.FromXMLFile(file) : null;
            if (culture == null)
            {
                LogManager.Log(LogLevel.WARN, LOGGER_NAME, string.Format("No culture file for [{0}].", cultureName));
                return false;
            }

            Dictionary<string, string> texts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<string, string> pair in culture.TranslationDictionary)
                texts[pair.Key] = pair.Value;

            lock (s_lock)
            {
                s_texts = texts;
                s_cultureInfo = new CultureInfo(string.IsNullOrEmpty(culture.Name) ? cultureName : culture.Name);
            }

            if (CultureChanged != null)
                CultureChanged();
            return true;
        }

        /// <summary>
        /// Asks every control of the tree that uses the culture to apply it again.
        /// </summary>
        public static void SetControlTextRecursive(Control control)
        {
            if (control is ICultureUser)
                ((ICultureUser)control).ApplyCulture();

            foreach (Control child in control.Controls)
                SetControlTextRecursive(child);
        }

        private static void EnsureLoaded()
        {
            if (s_texts != null)
                return;

            lock (s_lock)
            {
                if (s_texts != null)
                    return;
                // Set first so that the logging done while loading does not load again.
                s_texts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                s_cultureInfo = CultureInfo.CurrentCulture;
            }

            string name = CultureInfo.CurrentCulture.Name;
            if (name.Length == 0 || (!LoadCulture(name) && name != DEFAULT_CULTURE))
                LoadCulture(DEFAULT_CULTURE);
        }
    }
}
