using System;
using System.IO;
using System.Windows.Forms;
using Norlanor.Configuration;

namespace Norlanor
{
    /// <summary>
    /// Loads the theme that the configuration's theme manifest names for the screen size, from
    /// AppPath\themes, and hands it to the screens as CurrentTheme.
    /// </summary>
    public class ThemeManager : IDisposable
    {
        private const string LOGGER_NAME = "Norlanor.ThemeManager";

        private static Theme s_currentTheme = new Theme();

        public static event ThemeChangedEventHandler ThemeChanged;

        internal ThemeManager()
        {
        }

        public static Theme CurrentTheme
        {
            get { return s_currentTheme; }
        }

        public void LoadDefaultTheme()
        {
            EnvironmentManager env = NorlanorCore.Instance.EnvironmentManager;
            ThemeFileInfo tfi = NorlanorCore.Instance.NorlanorConfig.ThemeManifest.GetDefaultThemeFileInfo(env.ScreenWidth, env.ScreenHeight);
            if (tfi == null)
            {
                LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "No theme for a {0}x{1} screen.", env.ScreenWidth, env.ScreenHeight);
                return;
            }

            Theme theme = Theme.FromXMLFile(env.AppPath + "themes" + Path.DirectorySeparatorChar + tfi.FileName);
            if (theme == null)
            {
                LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Theme file[{0}] could not be loaded.", tfi.FileName);
                return;
            }

            s_currentTheme = theme;
            if (ThemeChanged != null)
                ThemeChanged();
        }

        /// <summary>
        /// Asks every control of the tree that uses the theme to apply it again.
        /// </summary>
        public static void SetControlThemeRecursive(Control control)
        {
            if (control is IThemeUser)
                ((IThemeUser)control).ApplyTheme();

            foreach (Control child in control.Controls)
                SetControlThemeRecursive(child);
        }

        public void Dispose()
        {
        }
    }
}
