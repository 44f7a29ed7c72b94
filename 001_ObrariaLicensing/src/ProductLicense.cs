/*
 * Holds one decoded license: which product option and type a key unlocks, the key text, whether it
 * is enabled or expired, and a date. Licenses builds these in ValidateLicenseKey, starting from
 * the name-based constructor's disabled placeholder and filling in properties once a key decodes.
 */
using System;

namespace Obraria.Licensing
{
    /// <summary>
    /// Numeric values matter: Licenses computes ProSEM and Eval or Full by adding 1 to an
    /// OPTIONKEYS row index, so None must stay at 0 and the order must not change.
    /// </summary>
    public enum ProductOption { None, ProSEM };
    public enum ProductType { None, Eval, Full} ;

    public class ProductLicense
    {
        private ProductOption _productOption;
        public ProductOption productOption
        {
            set { _productOption = value; }
            get { return _productOption; }
        }

        private ProductType _productType;
        public ProductType productType
        {
            set { _productType = value; }
            get { return _productType; }
        }

        private string _licenseKey;
        public string licenseKey
        {
            set { _licenseKey = value; }
            get { return _licenseKey; }
        }

        private bool _licenseEnabled;
        public bool licenseEnabled
        {
            set { _licenseEnabled = value; }
            get { return _licenseEnabled; }
        }

        private bool _licenseExpired;
        public bool licenseExpired
        {
            set { _licenseExpired = value; }
            get { return _licenseExpired; }
        }

        private DateTime _licenseDate;
        public DateTime licenseDate
        {
            set { _licenseDate = value; }
            get { return _licenseDate; }
        }

        /// <summary>
        /// productName is parsed case-insensitively against ProductOption, so "None" or "prosem"
        /// work but any other name throws. The result starts with type None, disabled, not expired,
        /// and today's date.
        /// </summary>
        public ProductLicense(string productName, string licenseKey)
            : this((ProductOption)Enum.Parse(typeof(ProductOption), productName, true), ProductType.None, licenseKey, false, false, DateTime.Today)
        {
        }

        public ProductLicense(ProductOption productOption, ProductType productType, string licenseKey,
            bool licenseEnabled, bool licenseExpired, DateTime licenseDate)
        {
            _productOption = productOption;
            _productType = productType;
            _licenseKey = licenseKey;
            _licenseEnabled = licenseEnabled;
            _licenseExpired = licenseExpired;
            _licenseDate = licenseDate;
        }
    }
}
