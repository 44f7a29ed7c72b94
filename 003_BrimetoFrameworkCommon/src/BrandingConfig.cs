namespace Brimeto.Framework.Common
{
    /// <summary>
    /// Configuration for specific branding such as regions or country
    /// </summary>
    public static class BrandingConfig
    {       
        /// <summary>
        /// The full name of the suite of products
        /// </summary>
        public static string SuiteName
        {
            get { return "Brimeto Access"; }
            // The setter body is empty, so an assignment made inside this class is discarded and
            // the getter keeps returning the literal. The same holds for every property here.
            private set { }
        }

        /// <summary>
        /// The name of the Installation Manager product.
        /// </summary>
        public static string InstallationManagerName
        {
            get { return "Brimeto Access Installation Manager"; }
            private set { }
        }

        /// <summary>
        /// The file that the Framework log file is written to.
        /// </summary>
        public static string FrameworkLogFile
        {
            // This is a bare file name with no directory part.
            get { return "BrimetoAccess.log"; }
            private set { }
        }

        /// <summary>
        /// The tag to identify the product in the license file.
        /// </summary>
        public static string LicenseFileWarrantyTag
        {
            // Changing this text changes the tag that identifies the product in licence files, so
            // it has to stay in step with those files.
            get { return "brimetoaccess"; }
            private set { }
        }

        /// <summary>
        /// What help layer do you want to be the default
        /// </summary>
        public static string DefaultHelpLayer
        {
            get { return "TA"; }
            private set { }
        }

        /// <summary>
        /// What help layer do you want to be the services help layer
        /// </summary>
        public static string ServicesHelpLayer
        {
            // This value is kept separate from the default help layer above.
            get { return "TASERVICES"; }
            private set { }
        }      

        /// <summary>
        /// The string to append to the back of the application version number.
        /// </summary>
        public static string EmulatorVersionSuffix
        {
            get { return ""; }
            private set { }
        }
    }
}
