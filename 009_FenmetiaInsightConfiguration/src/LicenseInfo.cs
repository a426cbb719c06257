/*
 * Holds one license's terms as a named configuration node that XmlSerializer maps to attributes,
 * with the customer details as a nested Customer element. The ILicense members return the same
 * values read-only.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class LicenseInfo : NamedConfigurationNode, ILicense {

        private LicenseType _Type;
        private int _MaxUserCount;
        private DateTime _ExpiryDate;
        private string _MinVersion;
        private string _MaxVersion;
        private CustomerLicenseInfo _Customer;

        public LicenseInfo() {
        }

        /// <summary>
        /// DefaultValue only affects writing: XmlSerializer leaves out the Type attribute when it
        /// equals Enterprise. Nothing here assigns Enterprise, so a new object, or one read without
        /// the attribute, holds the enum's zero value.
        /// </summary>
        [XmlAttribute]
        [DefaultValue(LicenseType.Enterprise)]
        public LicenseType Type {
            get {
                return _Type;
            }
            set {
                _Type = value;
            }
        }

        /// <summary>
        /// An absent attribute leaves 0.
        /// </summary>
        [XmlAttribute]
        public int MaxUserCount {
            get {
                return _MaxUserCount;
            }
            set {
                _MaxUserCount = value;
            }
        }

        /// <summary>
        /// XmlSerializer reads and writes this as an XML dateTime string; an absent attribute
        /// leaves DateTime.MinValue.
        /// </summary>
        [XmlAttribute]
        public DateTime ExpiryDate {
            get {
                return _ExpiryDate;
            }
            set {
                _ExpiryDate = value;
            }
        }

        /// <summary>
        /// Versions are kept as raw strings, and nothing here parses or compares them.
        /// </summary>
        [XmlAttribute]
        public string MinVersion {
            get {
                return _MinVersion;
            }
            set {
                _MinVersion = value;
            }
        }

        [XmlAttribute]
        public string MaxVersion {
            get {
                return _MaxVersion;
            }
            set {
                _MaxVersion = value;
            }
        }

        [XmlElement]
        public CustomerLicenseInfo Customer {
            get {
                return _Customer;
            }
            set {
                _Customer = value;
            }
        }

        //***************************************************************
        // ILicense
        LicenseType ILicense.Type {
            get {
                return Type;
            }
        }

        int ILicense.MaxUserCount {
            get {
                return MaxUserCount;
            }
        }

        DateTime ILicense.ExpiryDate {
            get {
                return ExpiryDate;
            }
        }

        string ILicense.MinVersion {
            get {
                return MinVersion;
            }
        }

        string ILicense.MaxVersion {
            get {
                return MaxVersion;
            }
        }

        /// <summary>
        /// The CustomerLicenseInfo is returned as ICustomerLicense, so it must implement that
        /// interface; a missing Customer element yields null.
        /// </summary>
        ICustomerLicense ILicense.Customer {
            get {
                return Customer;
            }
        }
    }
}
