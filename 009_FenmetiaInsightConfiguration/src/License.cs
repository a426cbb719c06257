using System;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Read-only view over the licence info; every value comes straight from it.
    /// </summary>
    public class License : NamedConfigurationNode, ILicense
    {
        private LicenseInfo _licenseInfo;

        public License(LicenseInfo licenseInfo)
            : base(licenseInfo)
        {
            _licenseInfo = licenseInfo;
        }

        /// <summary>
        /// Gets the type of this license
        /// </summary>
        public LicenseType Type
        {
            get { return _licenseInfo.Type; }
        }

        /// <summary>
        /// Gets  the maximum number of users (0 if unlimited - for enterprise, storage qualifier: no of consultants)
        /// </summary>
        public int MaxUserCount
        {
            // 0 means no user limit.
            get { return _licenseInfo.MaxUserCount; }
        }

        /// <summary>
        /// Gets  expiry date
        /// </summary>
        public DateTime ExpiryDate
        {
            get { return _licenseInfo.ExpiryDate; }
        }

        /// <summary>
        /// Gets the min version that can run with this license
        /// </summary>
        public string MinVersion
        {
            // The version bounds are strings, and this class does not parse or compare them.
            get { return _licenseInfo.MinVersion; }
        }

        /// <summary>
        /// Gets the max version that can run with this license
        /// </summary>
        public string MaxVersion
        {
            get { return _licenseInfo.MaxVersion; }
        }

        /// <summary>
        /// Gets the customer of this license
        /// </summary>
        public ICustomerLicense Customer
        {
            get { return _licenseInfo.Customer; }
        }
    }
}
