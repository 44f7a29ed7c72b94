using System.Xml.Serialization;
using Norlanor.Util;

namespace Norlanor.Configuration.Generic
{
    /// <summary>
    /// A generic configuration file: one root Group holding nested groups and elements.
    /// </summary>
    public class Configuration
    {
        Group _rootGroup;

        public Group RootGroup
        {
            get { return _rootGroup; }
        }

        /// <summary>
        /// Null when the file cannot be read (the error is logged).
        /// </summary>
        public static Configuration FromXMLFile(string filePath)
        {
            Group root = XMLUtil.FromXMLFile<Group>(filePath);
            if (root == null)
                return null;

            Configuration configuration = new Configuration();
            configuration._rootGroup = root;
            return configuration;
        }
    }
}
