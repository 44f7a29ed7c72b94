/*
 * Represents one named category in an XML translation tree: each category element holds its own
 * trans entries and may nest further category elements, so categories form a recursive hierarchy.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Norlanor
{
    [XmlType("category")]
    public class CultureCategoryData
    {
        string _name;
        List<CultureTransData> _transData;
        /// <summary>
        /// Neither list is created by this class, so code reading a category must allow for null.
        /// </summary>
        List<CultureCategoryData> _categoriesData;

        #region Properties

        [XmlAttribute("name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlElement("trans")]
        public List<CultureTransData> TranslationsData
        {
            get { return _transData; }
            set { _transData = value; }
        }

        [XmlElement("category")]
        public List<CultureCategoryData> CategoriesData
        {
            get { return _categoriesData; }
            set { _categoriesData = value; }
        }

        #endregion
    }
}
