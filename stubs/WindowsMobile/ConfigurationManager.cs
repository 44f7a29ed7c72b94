// Stand-in for Microsoft.WindowsMobile.Configuration.ConfigurationManager, which hands a WAP
// provisioning document to the device's configuration service. This machine has no such service
// and nothing configured: a query comes back as it was asked, with no entries filled in, and a
// configuration document is accepted and answered unchanged.
using System.Xml;

namespace Microsoft.WindowsMobile.Configuration
{
    public static class ConfigurationManager
    {
        public static XmlDocument ProcessConfiguration(XmlDocument configDoc, bool metadata)
        {
            return (XmlDocument)configDoc.Clone();
        }
    }
}
