/*
 * Maps one theme screen entry from XML: the screen width and height it applies to, as attributes,
 * and the list of theme files used for it.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace Norlanor.Configuration
{
    [XmlType("themeScreenInfo")]
    public class ThemeScreenInfo
    {
        int _screenWidth;
        int _screenHeight;
        List<ThemeFileInfo> _themeFileInfoList;

        [XmlAttribute("screenWidth")]
        public int ScreenWidth
        {
            get { return _screenWidth; }
            set { _screenWidth = value; }
        }

        [XmlAttribute("screenHeight")]
        public int ScreenHeight
        {
            get { return _screenHeight; }
            set { _screenHeight = value; }
        }

        [XmlElement("themeFileInfo")]
        public List<ThemeFileInfo> ThemeFileInfoList
        {
            get { return _themeFileInfoList; }
            set { _themeFileInfoList = value; }
        }
    
        public ThemeScreenInfo()
        {
            // The sizes stay 0 unless the XML sets them. The list starts empty, so a screen
            // without file elements gives an empty list.
            _themeFileInfoList = new List<ThemeFileInfo>();
        }
    }
}
