/*
 * Exposes typed application settings read by key from SafeConfigurationManager.AppSettings, and
 * most getters re-read and re-parse the raw string on every access. Booleans and integers go
 * through TryParse, and enums go through Enum.TryParse. When a value is missing or unusable, each
 * getter falls back either to the type's zero value or to a fixed default. String settings fall
 * back to fixed text or to other settings, so DiskCachePath and LicenseName both depend on
 * ProductName. Only DeveloperMode keeps state: it caches the first value parsed successfully, or a
 * value assigned through its setter.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Fenmetia.Insight.Configuration;

namespace Fenmetia.Insight.Configuration
{
    public partial class AppSettingshelpers
    {
        /// <summary>
        /// Stays null until a value is parsed from configuration or assigned; after that it
        /// overrides the configuration for the rest of the process.
        /// </summary>
        private static bool? _developerMode;
        public static bool DeveloperMode
        {
            get
            {
                bool value;
                // Configuration is read only while nothing is cached. A missing or unparsable
                // value leaves the cache null, so the next read tries configuration again, and
                // this read returns false.
                if(!_developerMode.HasValue && bool.TryParse(SafeConfigurationManager.AppSettings["DeveloperMode"], out value))
                {
                    _developerMode = value;
                }

                if(_developerMode.HasValue) return _developerMode.Value;
                return false;
            }
            set
            {
                _developerMode = value;
            }
        }

        public static bool DisableFunctionLookup
        {
            get
            {
                bool result;
                // bool.TryParse accepts only "true" or "false" in any letter case, with
                // surrounding whitespace ignored. Anything else, including "1", "yes" or a missing
                // key, leaves result false.
                bool.TryParse(SafeConfigurationManager.AppSettings["DisableFunctionLookup"], out result);
                return result;
            }
        }

        public static string ProductName
        {
            get
            {
                string result = SafeConfigurationManager.AppSettings["ProductName"];
                // A whitespace-only value counts as unset here, whereas DiskCachePath and
                // LicenseName only treat null or empty as unset.
                if(string.IsNullOrWhiteSpace(result)) result = "Solution 7";
                return result;
            }
        }

        public static string ProductDesc
        {
            // Returned as stored, with no fallback, so callers may receive whatever the
            // configuration gives for a missing key.
            get { return SafeConfigurationManager.AppSettings["ProductDesc"]; }
        }

        public static string SupportEmail
        {
            get
            {
                string result = SafeConfigurationManager.AppSettings["SupportEmail"];
                // Whitespace-only or missing values fall back to a fixed support address.
                if(string.IsNullOrWhiteSpace(result)) result = "support@fenmetia.example";
                return result;
            }
        }

        public static bool RefreshObjectsOnSourceParamChange
        {
            get
            {
                bool result;
                bool.TryParse(SafeConfigurationManager.AppSettings["RefreshObjectsOnSourceParamChange"], out result);
                return result;
            }
        }

        public static bool RefreshObjectsOnWorkbookRefresh
        {
            get
            {
                bool result;
                // Unlike the plain-parse flags, a failed parse here yields true, so the option
                // stays on unless the setting parses as "false".
                if(!bool.TryParse(SafeConfigurationManager.AppSettings["RefreshObjectsOnWorkbookRefresh"], out result)) result = true;
                return result;
            }
        }

        public static bool ShowColumnHeaders
        {
            get
            {
                bool result;
                // The explicit false only repeats what a failed TryParse already leaves in result.
                if (!bool.TryParse(SafeConfigurationManager.AppSettings["ShowColumnHeaders"], out result)) result = false;
                return result;
            }
        }

        public static bool FillFormulasAboveLeft
        {
            get
            {
                bool result;
                if(!bool.TryParse(SafeConfigurationManager.AppSettings["FillFormulasAboveLeft"], out result)) result = true;
                return result;
            }
        }

        public static int AboveLeftFillCells
        {
            get
            {
                int result;
                // There is no fallback and no range check: a missing or non-numeric value gives 0,
                // and negative numbers pass through.
                int.TryParse(SafeConfigurationManager.AppSettings["AboveLeftFillCells"], out result);
                return result;
            }
        }

        public static bool FillFormulasBelowRight
        {
            get
            {
                bool result;
                if(!bool.TryParse(SafeConfigurationManager.AppSettings["FillFormulasBelowRight"], out result)) result = true;
                return result;
            }
        }

        public static int BelowRightFillCells
        {
            get
            {
                int result;
                // Same as AboveLeftFillCells: 0 when the value cannot be parsed, and any parsed
                // integer is returned unchanged.
                int.TryParse(SafeConfigurationManager.AppSettings["BelowRightFillCells"], out result);
                return result;
            }
        }

        public static bool AutoFormat
        {
            get
            {
                bool result;
                if(!bool.TryParse(SafeConfigurationManager.AppSettings["AutoFormat"], out result)) result = true;
                return result;
            }
        }

        public static bool AutoGeneratePrefetchQueries
        {
            get
            {
                bool result;
                if (!bool.TryParse(SafeConfigurationManager.AppSettings["AutoGeneratePrefetchQueries"], out result)) result = true;
                return result;
            }
        }

        public static bool ResultQueryWhileYouWait
        {
            get
            {
                bool result;
                bool.TryParse(SafeConfigurationManager.AppSettings["ResultQueryWhileYouWait"], out result);
                return result;
            }
        }

        public static bool AutoActivate
        {
            get
            {
                bool result;
                bool.TryParse(SafeConfigurationManager.AppSettings["AutoActivate"], out result);
                return result;
            }
        }


        public static int ConnectionThrottle
        {
            get
            {
                int result;
                // Values below 1 are rejected along with unparsable ones. For example, "0", "-3"
                // or "abc" give 12, while "20" gives 20.
                if(!int.TryParse(SafeConfigurationManager.AppSettings["ConnectionThrottle"], out result) || result<1) result = 12;
                return result;
            }
        }

        public static bool DiskCacheEnabled
        {
            get
            {
                bool result;
                bool.TryParse(SafeConfigurationManager.AppSettings["DiskCacheEnabled"], out result);
                return result;
            }
        }

        public static string DiskCachePath
        {
            get
            {
                string result = SafeConfigurationManager.AppSettings["DiskCachePath"];
                // An empty value builds the path from the temp folder. For example, a ProductName
                // of "Acme" gives Path.GetTempPath() combined with "AcmeCache". A whitespace-only
                // value is returned unchanged.
                if(string.IsNullOrEmpty(result)) result = Path.Combine(Path.GetTempPath(), ProductName + "Cache");
                return result;
            }
        }



        public static string LicenseName
        {
            get
            {
                string result = SafeConfigurationManager.AppSettings["LicenseName"];
                // The fallback chains through ProductName, which itself falls back to a fixed name
                // when that setting is blank.
                if(string.IsNullOrEmpty(result)) result = ProductName;
                return result;
            }
        }

        public static int MaxValuesPerParameter
        {
            get
            {
                int result;
                // 1000 is used only when parsing fails; "0" or a negative number is returned as
                // is.
                if(!int.TryParse(SafeConfigurationManager.AppSettings["MaxValuesPerParameter"], out result)) result = 1000;
                return result;
            }
        }

        public static int LicenseTickInterval
        {
            get
            {
                int result;
                if(!int.TryParse(SafeConfigurationManager.AppSettings["LicenseTickInterval"], out result)) result = 300;
                return result;
            }
        }

        public static int MaxRecordCount
        {
            get
            {
                int result;
                // As with the other integer limits, any parsable value, including 0 or a negative
                // one, overrides the 65534 default.
                if(!int.TryParse(SafeConfigurationManager.AppSettings["MaxRecordCount"], out result)) result = 65534;
                return result;
            }
        }

        public static FunctionExecutionMode DefaultExecutionMode
        {
            get
            {
                FunctionExecutionMode result;
                // Enum.TryParse matches member names case-sensitively and also accepts numeric
                // strings, so a number that matches no defined member still parses and is
                // returned.
                if(!Enum.TryParse(SafeConfigurationManager.AppSettings["DefaultExecutionMode"], out result)) result = FunctionExecutionMode.MultiThreaded;
                return result;
            }
        }

        public static AggregationMode DefaultClientAggregateMode
        {
            get
            {
                AggregationMode result;
                // Parsing follows the same rules as DefaultExecutionMode, with
                // AggregationMode.Always as the fallback.
                if(!Enum.TryParse(SafeConfigurationManager.AppSettings["DefaultClientAggregateMode"], out result)) result = AggregationMode.Always;
                return result;
            }
        }

        public static bool ConvertExcelEmptyToMissing
        {
            get
            {
                bool result;
                if(!bool.TryParse(SafeConfigurationManager.AppSettings["ConvertExcelEmptyToMissing"], out result)) result = true;
                return result;
            }
        }

        public static bool EnableNULLHack
        {
            get
            {
                bool result;
                // As with ShowColumnHeaders, the explicit false matches what a failed parse
                // already leaves.
                if(!bool.TryParse(SafeConfigurationManager.AppSettings["EnableNULLHack"], out result)) result = false;
                return result;
            }
        }

    }
}
