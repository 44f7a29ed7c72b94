/*
 * Holds four settable strings for one file: its name, file version, product version and a
 * category. There is no logic and no constructor, so any value not set stays null.
 */
namespace Norlanor
{
    /// <summary>
    /// One assembly of the application folder with its versions, as listed by EnvironmentManager.
    /// </summary>
    public class InstalledComponent
    {
        string _fileName;
        string _fileVersion;
        string _productVersion;
        string _category;

        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }

        public string FileVersion
        {
            get { return _fileVersion; }
            set { _fileVersion = value; }
        }

        public string ProductVersion
        {
            get { return _productVersion; }
            set { _productVersion = value; }
        }

        public string Category
        {
            get { return _category; }
            set { _category = value; }
        }
    }
}
