using System;
using System.Linq;
using Fenmetia.Insight.Configuration;
using System.Xml.Serialization;
using System.IO;
using Microsoft.VisualBasic;

namespace Fenmetia.Insight.Configuration
{

    public sealed partial class LicenseHelper
    {
        const string DefaultSeed = "SEED_PLACEHOLDER";

        static string[] legacyLicenseNames = new string[] { "SmartView" };


        private LicenseHelper()
        {

        }


        /// <summary>Creates and returns a valid LicenseInfo object using the given variables to populate the various name/value pairs.</summary>
        /// <param name="licenseName">The name of the license (SmartView)</param>
        /// <param name="type">Indictes if the license is 3PS or Customer</param>
        /// <param name="maxUserCount">The max number of unique users that can login during the license period</param>
        /// <param name="expiryDate">The date the license expires</param>
        /// <remarks></remarks>
        public static LicenseInfo CreateLicenseInfo(
            string licenseName,
            LicenseType type,
            Int32 maxUserCount,
            DateTime expiryDate,
            string minVersion,
            string maxVersion,
            string customerName)
        {
            var licenseInfo = new LicenseInfo
            {
                Name = licenseName,
                Type = type,
                MaxUserCount = maxUserCount,
                ExpiryDate = expiryDate                
            };   

            if (string.IsNullOrEmpty(minVersion) == false)
            {
                licenseInfo.MinVersion = minVersion;
            }
            //end if

            if (string.IsNullOrEmpty(maxVersion) == false)
            {
                licenseInfo.MaxVersion = maxVersion;
            }
            //end if
              
            licenseInfo.Customer = new CustomerLicenseInfo
            {
                Name = customerName
            };

            //don't remove xml namespaces in older licenses, as it will cause the key checksum to fail
            licenseInfo.Customer.LicenseKey = GenerateCustomerLicenseKey(licenseInfo, string.CompareOrdinal(minVersion, "4.3.5228") >= 0);

            return licenseInfo;
        }


        /// <summary>
        /// Returns True if a license name is valid
        /// </summary>
        /// <param name="license"></param>
        /// <returns>System.Boolean</returns>
        public static bool HasValidName(LicenseInfo license)
        {
            if (string.IsNullOrEmpty(license.Name))
            {
                return false;
            }
            else
            {
                return (license.Name == AppSettingshelpers.LicenseName || legacyLicenseNames.Contains(license.Name));
            }
            //end if                     
        }


        /// <summary>
        /// Returns True if the CustomerLicense seems to contain a valid Customer license attached to the main license
        /// </summary>
        /// <param name="license"></param>
        /// <returns>System.Boolean</returns>
        public static bool HasValidCustomer(LicenseInfo license)
        {
            if (license.Customer != null)
            {
                return (license.Customer.LicenseKey == GenerateCustomerLicenseKey(license, false) ||
                    license.Customer.LicenseKey == GenerateCustomerLicenseKey(license, true));
            }

            return false;
        }





        /// <summary>
        /// Returns true if the license is expired
        /// </summary>
        /// <param name="license"></param>
        /// <returns>System.Boolean</returns>
        /// <remarks></remarks>
        public static bool HasExpired(LicenseInfo license, DateTime activeDate, Version appVersion)
        {
            Version min = null;
            Version max = null;
            Version.TryParse(license.MinVersion, out min);
            Version.TryParse(license.MaxVersion, out max);

            if (DateTime.Compare(activeDate, license.ExpiryDate) > 0)
            {
                //expired
                return true;
            }
            else if (min != null && min > appVersion)
            {
                //version too old
                return true;
            }
            else if (max != null && max < appVersion)
            {
                //version too new
                return true;
            }
            else
            {
                return false;
            }
            //end if    
        }




        /// <summary>
        /// Generates the Customer License Key for a Retail/3PS or a Customer License
        /// </summary>
        /// <param name="license"></param>
        /// <param name="removeXMLNamespaces"></param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        private static string GenerateCustomerLicenseKey(LicenseInfo license, bool removeXMLNamespaces)
        {
            if (license.Type == LicenseType.Retail)
            {
                //uses a double seed server side still, so just sign with the double seeds to try to prevent hackers
                return GenerateKey(GenerateKey(DefaultSeed, license.Name), license.Customer.Name, license.MaxUserCount, license.ExpiryDate);
            }
            else
            {
                return GenerateKey(license, removeXMLNamespaces);
            }
            //end if
        }



        #region Key Generation Methods/Overloads

        /// <summary>Generates a key based on a name and the default max user count and default expiry date</summary>
        /// <param name="name">A String representing the name to be licensed.</param>
        /// <param name="seed"></param>
        /// <remarks></remarks>
        private static string GenerateKey(string seed, string name)
        {
            return GenerateKey(seed, name, 99999, new DateTime(2999, 12, 31));
        }




        /// <summary>Generates an license key given a name and seed</summary>
        /// <param name="name">A String representing the name to be licensed.</param>
        /// <param name="maxUserCount">A integer representing the maximum user count allowed for the license.</param>
        /// <param name="expiryDate">A DateTime representing the license expiry date.</param>
        /// <param name="seed"></param>
        /// <remarks></remarks>
        private static string GenerateKey(string seed, string name, Int32 maxUserCount, DateTime expiryDate)
        {
            return StringEncryptionExtension.Encrypt(Strings.Left(name + Strings.Space(20), 20) + Strings.Right("00000" + maxUserCount, 5) + expiryDate.ToString("s"), seed);
        }

        #endregion





        /// <summary>Generates an key given a name and seed</summary>
        /// <param name="license">A licensInfo object that the key will be generated for.</param>
        /// <param name="removeXMLNamespaces">Indicates if namespaces will be included in the serialzied object.</param>
        /// <remarks></remarks>
        private static string GenerateKey(LicenseInfo license, bool removeXMLNamespaces)
        {
            // initialize the memory stream object
            System.IO.Stream objStream = new MemoryStream();
            try
            {
                //store the key to be calculated later
                var customerLicenseKey = license.Customer.LicenseKey;

                //clear the key so we can serialize the rest of the object
                license.Customer.LicenseKey = null;

                // do the serialize
                XmlSerializer serializer = new XmlSerializer(license.GetType());

                if (removeXMLNamespaces == true)
                {
                    XmlSerializerNamespaces namespaces = new XmlSerializerNamespaces();
                    namespaces.Add("", "");

                    serializer.Serialize(objStream, license, namespaces);
                }
                else
                {
                    serializer.Serialize(objStream, license);
                }
                //end if

                //restore the key after we serialize
                license.Customer.LicenseKey = customerLicenseKey;

                // get the hash value from the serialized form of the object
                objStream.Position = 0;
                return Convert.ToBase64String(System.Security.Cryptography.SHA256.Create().ComputeHash(objStream));
            }
            finally
            {
                objStream.Close();
            }
        }
    }
    //end class
}
//end namespace
