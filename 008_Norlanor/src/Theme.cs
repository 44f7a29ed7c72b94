/*
 * Holds a theme read from XML: lists of colour, font and image entries, plus the folder of the
 * file it came from. Lookups lower-case the requested key and go through a dictionary for each
 * kind, filled lazily. Colours and fonts are all converted on the first lookup of their kind,
 * while images are loaded one at a time from the theme's folder on first request. Once a cache
 * exists, later changes to the lists are not seen.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Xml.Serialization;
using Norlanor.Configuration;

namespace Norlanor
{
    /// <summary>
    /// Maps a theme file: colours, fonts and images by key (keys are lower-cased). An unknown
    /// colour key gives Color.Empty, an unknown font key the default font, an unknown image key
    /// null.
    /// </summary>
    [XmlType("theme")]
    public class Theme
    {
        private const string LOGGER_NAME = "Norlanor.Theme";

        private string _name;
        private List<ThemeColorData> _colors = new List<ThemeColorData>();
        private List<ThemeFontData> _fonts = new List<ThemeFontData>();
        private List<ThemeImageData> _images = new List<ThemeImageData>();
        /// <summary>
        /// Prefix for image file names. It is empty unless FromXMLFile set it, in which case it
        /// ends with a directory separator.
        /// </summary>
        private string _folder = string.Empty;

        private Dictionary<string, Color> _colorCache;
        private Dictionary<string, Font> _fontCache;
        private Dictionary<string, Bitmap> _imageCache;
        private ImageAttributes _transImageAttributes;

        [XmlAttribute("name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlElement("color")]
        public List<ThemeColorData> Colors
        {
            get { return _colors; }
            set { _colors = value; }
        }

        [XmlElement("font")]
        public List<ThemeFontData> Fonts
        {
            get { return _fonts; }
            set { _fonts = value; }
        }

        [XmlElement("image")]
        public List<ThemeImageData> Images
        {
            get { return _images; }
            set { _images = value; }
        }

        /// <summary>
        /// Draws images with the theme's "transparent" colour left out.
        /// </summary>
        [XmlIgnore]
        public ImageAttributes TransImageAttributes
        {
            get
            {
                // Built once, so the transparent colour is read only on first use; the low and
                // high keys are equal, so only that exact colour is left out.
                if (_transImageAttributes == null)
                {
                    Color transparent = GetColor("transparent");
                    _transImageAttributes = new ImageAttributes();
                    _transImageAttributes.SetColorKey(transparent, transparent);
                }
                return _transImageAttributes;
            }
        }

        public static Theme FromXMLFile(string filePath)
        {
            Theme theme = Util.XMLUtil.FromXMLFile<Theme>(filePath);
            if (theme != null)
                theme._folder = Path.GetDirectoryName(filePath) + Path.DirectorySeparatorChar;
            return theme;
        }

        public Color GetColor(string key)
        {
            if (_colorCache == null)
            {
                _colorCache = new Dictionary<string, Color>();
                foreach (ThemeColorData color in _colors)
                    _colorCache[color.Key] = color.ToColor();
            }

            Color retVal;
            if (key != null && _colorCache.TryGetValue(key.ToLower(), out retVal))
                return retVal;
            return Color.Empty;
        }

        public Font GetFont(string key)
        {
            if (_fontCache == null)
            {
                _fontCache = new Dictionary<string, Font>();
                foreach (ThemeFontData font in _fonts)
                    _fontCache[font.Key] = font.ToFont();
            }

            Font retVal;
            if (key != null && _fontCache.TryGetValue(key.ToLower(), out retVal))
                return retVal;
            return SystemFonts.DefaultFont;
        }

        public Bitmap GetImage(string key)
        {
            if (_imageCache == null)
                _imageCache = new Dictionary<string, Bitmap>();
            if (key == null)
                return null;

            key = key.ToLower();
            Bitmap retVal;
            if (!_imageCache.TryGetValue(key, out retVal))
            {
                // Find takes the first entry with this key, and stored keys must be lower-case
                // here too.
                ThemeImageData image = _images.Find(i => i.Key == key);
                if (image != null)
                {
                    try
                    {
                        retVal = new Bitmap(_folder + image.FileName);
                    }
                    catch (Exception ex)
                    {
                        LogManager.Log(LogLevel.WARN, LOGGER_NAME, string.Format("Image[{0}] could not be loaded.", image.FileName), ex);
                    }
                }
                // Missing entries and failed loads are cached as null too, so each is looked up,
                // and logged, only once.
                _imageCache[key] = retVal;
            }
            return retVal;
        }
    }
}
