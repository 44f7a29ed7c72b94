using System;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// One product of the subscription licence, read from the children of its product element;
    /// its "state" child holds the licence state (a LicenseState name or number).
    /// </summary>
    public class ProductLicenseInfo
    {
        private readonly SubscriptionServiceClient.LicenseState _state;

        public ProductLicenseInfo(SimpleXmlParser product)
        {
            _state = (SubscriptionServiceClient.LicenseState)Enum.Parse(typeof(SubscriptionServiceClient.LicenseState), product.Get("state", "None"), true);
        }

        public SubscriptionServiceClient.LicenseState GetLicenseState()
        {
            return _state;
        }
    }
}
