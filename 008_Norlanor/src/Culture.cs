/*
 * Loads a named set of translations from an XML culture file and flattens its nested categories
 * into one dictionary from key to text. FromXMLFile deserializes the file and records the path. It
 * then walks every category and its child categories depth-first, adding each translation. A later
 * duplicate key overwrites the earlier value and logs a warning. ToXMLFile writes the object back
 * and remembers the path only when saving succeeds. The dictionary is filled only through
 * FromXMLFile, so a Culture built with the constructor alone has an empty one.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

using System.Windows.Forms;
using Norlanor.Configuration.Generic;
using Norlanor.Workflow.Jobs;
using Norlanor.Util;

namespace Norlanor
{
    [XmlTypeAttribute("culture")]
    public class Culture
    {

        private const string LOGGER_NAME = "Norlanor.Culture";

        #region " AUTO-DESERIALIZED PROPERTIES "
        [XmlAttribute("name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlElementAttribute("category")]
        public List<CultureCategoryData> CategoriesData
        {
            get { return _categoriesData; }
            set { _categoriesData = value; }
        }
        #endregion

        #region " DICTIONARIES "

        /// <summary>
        /// Flattened translations from all categories, filled by InitializeDictionary; the
        /// XmlIgnore attribute keeps them out of the XML.
        /// </summary>
        private Dictionary<string, string> _transDictionary;

        [XmlIgnore()]
        internal Dictionary<string, string> TranslationDictionary
        {
            get { return _transDictionary; }
        }

        #endregion

        #region " PRIVATE MEMBERS "

        private string _name;
        private List<CultureCategoryData> _categoriesData;

        /// <summary>
        /// Path of the file this culture was loaded from or was last saved to successfully.
        /// </summary>
        private string _filePath;

        #endregion

        #region " CONSTRUCTORS "
        public Culture()
        {
            // Created here so the dictionary exists before InitializeDictionary adds to it after
            // loading.
            _transDictionary = new Dictionary<string, string>();
        }
        #endregion

        #region " PRIVATE METHODS "
        private void InitializeDictionary()
        {
            // Top-level categories are processed in file order, so for a repeated key the later
            // category's text wins.
            for (int i = 0; i < _categoriesData.Count; i++)
                InitCategoryData(_categoriesData[i]);
        }

        private void InitCategoryData(CultureCategoryData ctData)
        {
            //Add the translations to dictionary
            for (int i = 0; i < ctData.TranslationsData.Count; i++)
            {
                CultureTransData ctTransData = ctData.TranslationsData[i];
                // The first occurrence of a key is added; later ones overwrite it. For example,
                // key "ok" set to "OK" in category A and then to "Okay" in A's child B leaves
                // "Okay".
                if (!_transDictionary.ContainsKey(ctTransData.Key))
                    _transDictionary.Add(ctTransData.Key, ctTransData.Value);
                else
                {
                    LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, @"Norlanor.Culture.InititCategoryData -- Duplicated key[{0}] detected.", ctTransData.Key);
                    _transDictionary[ctTransData.Key] = ctTransData.Value;
                }
            }
            //the children
            if (ctData.CategoriesData != null)
            {
                // Children are handled after this category's own translations, so a child's entry
                // replaces a parent's entry with the same key.
                for (int i = 0; i < ctData.CategoriesData.Count; i++)
                    InitCategoryData(ctData.CategoriesData[i]);
            }
        }

        #endregion

        #region " PUBLIC METHODS "
        public static Culture FromXMLFile(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
                throw new ArgumentException("File Path is null or empty");

            Culture culture;

            try
            {
                // Any exception while loading is logged and turned into a null result, so callers
                // must check for null rather than catch.
                culture = XMLUtil.FromXMLFile<Culture>(filePath);
            }
            catch (Exception ex)
            {
                culture = null;
                LogManager.Log(LogLevel.ERROR, LOGGER_NAME, @"Unknown error detected, see exception", ex);
            }

            if (culture == null)
            {
                LogManager.Log(LogLevel.WARN, LOGGER_NAME, string.Format(@"Unable to load culture with file name[{0}].", filePath));
            }
            else
            {
                // The path and the dictionary are set only for a culture that loaded successfully.
                culture._filePath = filePath;
                culture.InitializeDictionary();
            }

            return culture;
        }

        public bool ToXMLFile(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
                throw new ArgumentException("File Path is null or empty");
            
            // Only the name and the category data are written; the flattened dictionary is
            // excluded from the XML.
            bool result = XMLUtil.ToXMLFile<Culture>(this, filePath);
            if (result)
                _filePath = filePath;

            return result;
        }
        
        #endregion
    }
}
