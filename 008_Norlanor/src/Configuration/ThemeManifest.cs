/*
 * Maps a themeManifest XML document to a list of theme entries, one per screen size, and looks
 * them up by exact width and height; both lookups take the first matching entry in list order.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlTypeAttribute("themeManifest")]
    public class ThemeManifest
    {
        List<ThemeScreenInfo> _themeScreenInfoList;

        [XmlElement("themeScreenInfo")]
        public List<ThemeScreenInfo> ThemeScreenInfoList
        {
            get { return _themeScreenInfoList; }
            set { _themeScreenInfoList = value; }
        }

        public ThemeManifest()
        {
            _themeScreenInfoList = new List<ThemeScreenInfo>();            
        }

        /// <summary>
        /// Returns the first file of the first entry that matches both dimensions and has a file,
        /// or null; e.g. with two 480x640 entries, the first empty and the second [a, b], the
        /// result is a.
        /// </summary>
        public ThemeFileInfo GetDefaultThemeFileInfo(int screenWidth, int screenHeight)
        {
            ThemeFileInfo tfi = null;

            for (int i = 0; i < _themeScreenInfoList.Count; i++)
            {
                if (_themeScreenInfoList[i].ScreenWidth.Equals(screenWidth) &&
                    _themeScreenInfoList[i].ScreenHeight.Equals(screenHeight) && 
                    _themeScreenInfoList[i].ThemeFileInfoList.Count > 0)
                {
                    tfi = _themeScreenInfoList[i].ThemeFileInfoList[0];
                    break;
                }
            }

            return tfi;
        }

        /// <summary>
        /// Unlike the default lookup, an entry with an empty list still matches, and the entry's
        /// own list is returned rather than a copy; null when no size matches.
        /// </summary>
        public List<ThemeFileInfo> GetInstalledThemeFileInfoList(int screenWidth, int screenHeight)
        {
            List<ThemeFileInfo> tfiList = null;

            for (int i = 0; i < _themeScreenInfoList.Count; i++)
            {
                if (_themeScreenInfoList[i].ScreenWidth.Equals(screenWidth) &&
                    _themeScreenInfoList[i].ScreenHeight.Equals(screenHeight))
                {
                    tfiList = _themeScreenInfoList[i].ThemeFileInfoList;
                    break;
                }
            }

            return tfiList;
        }
    }
}
