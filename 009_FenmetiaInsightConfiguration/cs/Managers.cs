// Registries of tables and visualisations (as ListManager is for lists) and the user value helper
// of Fenmetia.Insight.Configuration: called by CategoryManager and the parts using this library,
// missing in the first commit.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;
    using Fenmetia.Insight.Interfaces.Excel;

    public sealed class TableManager
    {
        private TableManager()
        {
        }

        private static NamedConfigurationNodeCollection<Table> _Tables = new NamedConfigurationNodeCollection<Table>();

        public static NamedConfigurationNodeCollection<Table> Tables
        {
            get { return _Tables; }
            set { _Tables = value; }
        }

        public static void LoadFromConfigurationManager()
        {
            Tables.Clear();
            Tables.AddRange(ConfigurationManager.Instance.TableInfos, true);
        }

        public static void ClearErrorFlags()
        {
            foreach (Table table in Tables)
            {
                table.IsValid = true;
            }
        }
    }

    public sealed class VisualisationManager
    {
        private VisualisationManager()
        {
        }

        private static NamedConfigurationNodeCollection<Visualisation> _Visualisations = new NamedConfigurationNodeCollection<Visualisation>();

        public static NamedConfigurationNodeCollection<Visualisation> Visualisations
        {
            get { return _Visualisations; }
            set { _Visualisations = value; }
        }

        public static void LoadFromConfigurationManager()
        {
            Visualisations.Clear();
            if (ConfigurationManager.Instance.VisualisationInfos != null)
                Visualisations.AddRange(ConfigurationManager.Instance.VisualisationInfos, true);
        }
    }

    /// <summary>Tests and converts the values a user gives for parameters.</summary>
    public static class UserValuesManager
    {
        /// <summary>The text a value shows in a reference box: a range's address, other values as text, nothing as "".</summary>
        public static string GetValueString(object value)
        {
            var range = value as IRange;
            if (range != null) return range.get_Address(true, true);
            return value == null ? string.Empty : Convert.ToString(value);
        }

        private static readonly Dictionary<string, xlError> _errorTexts = new Dictionary<string, xlError>(StringComparer.OrdinalIgnoreCase)
        {
            { "#NULL!", xlError.xlErrNull },
            { "#DIV/0!", xlError.xlErrDiv0 },
            { "#VALUE!", xlError.xlErrValue },
            { "#REF!", xlError.xlErrRef },
            { "#NAME?", xlError.xlErrName },
            { "#NUM!", xlError.xlErrNum },
            { "#N/A", xlError.xlErrNA },
        };

        /// <summary>The xlError code of an Excel error value (COM CVErr numbers carry it in the low word).</summary>
        private static int? ErrorCode(object value)
        {
            if (value is xlError) return (int)(xlError)value;
            if (value is int)
            {
                var number = (int)value;
                if (number < 0) number &= 0xFFFF;
                if (Enum.IsDefined(typeof(xlError), number)) return number;
            }
            return null;
        }

        /// <summary>
        /// Whether value is an Excel error; with includeErrorText, also its text ("#N/A", "#REF!" ...).
        /// </summary>
        public static bool IsError(object value, bool includeErrorText)
        {
            if (value == null) return false;
            if (value is xlError) return true;
            if (value is int && (int)value < 0 && ErrorCode(value).HasValue) return true;
            var text = value as string;
            return includeErrorText && text != null && _errorTexts.ContainsKey(text.Trim());
        }

        /// <summary>The xlError an error value, code or text stands for (the value itself otherwise).</summary>
        public static object ResolveError(object value)
        {
            var code = ErrorCode(value);
            if (code.HasValue) return (xlError)code.Value;
            var text = value as string;
            xlError error;
            if (text != null && _errorTexts.TryGetValue(text.Trim(), out error)) return error;
            return value;
        }

        /// <summary>Whether the text is an array constant ({1,2,3}).</summary>
        public static bool IsArrayString(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return false;
            var text = value.Trim();
            return text.StartsWith("{", StringComparison.Ordinal) && text.EndsWith("}", StringComparison.Ordinal);
        }

        /// <summary>The text without its quoted parts ("..." with "" inside).</summary>
        public static string RemoveQuotedText(string value)
        {
            if (string.IsNullOrEmpty(value)) return value;
            return Regex.Replace(value, "\"(?:[^\"]|\"\")*\"", string.Empty);
        }

        /// <summary>Whether the text holds a parameter token ({Name}).</summary>
        public static bool ContainsParameterToken(string value)
        {
            return !string.IsNullOrEmpty(value) && Regex.IsMatch(RemoveQuotedText(value), @"\{[^{}\d][^{}]*\}");
        }

        /// <summary>
        /// The value of a user value (a formula, reference or constant) as the application
        /// resolves it for the data type; with threadSafe, through the thread-safe application
        /// where there is one.
        /// </summary>
        public static object ResolveValue(object value, DataType dataType, bool threadSafe)
        {
            var application = threadSafe && ExcelProviders.HasThreadSafeApplication ? ExcelProviders.ThreadSafeApplication : ExcelProviders.Application;
            return application == null ? value : application.ResolveUserValue(value, dataType);
        }

        /// <summary>Null and DBNull as the value Excel shows for them (an empty string).</summary>
        public static object HandleNull(object value)
        {
            return value == null || value is DBNull ? (object)string.Empty : value;
        }

        /// <summary>Null and DBNull as the empty value of the data type (0, False or an empty string).</summary>
        public static object HandleNull(DataType dataType, object value)
        {
            if (value != null && !(value is DBNull)) return value;
            switch (dataType)
            {
                case DataType.Number:
                case DataType.Numeric:
                case DataType.Integer:
                case DataType.Whole:
                case DataType.Double:
                case DataType.Decimal:
                case DataType.Currency:
                    return 0d;
                case DataType.Boolean:
                    return false;
                default:
                    return string.Empty;
            }
        }

        /// <summary>A function's null result as the empty value of its return type; other objects as HandleNull.</summary>
        public static object HandleNull(XDIFObjectBase xdifObject, object value)
        {
            var function = xdifObject as Function;
            return function == null ? HandleNull(value) : HandleNull(function.ReturnDataType, value);
        }

        /// <summary>An empty Excel cell (null or empty) as the empty value of the data type.</summary>
        public static object HandleExcelEmpty(DataType dataType, object value)
        {
            if (value is string && ((string)value).Length == 0) value = null;
            return HandleNull(dataType, value);
        }

        /// <summary>The value a function returns when it has no result (#N/A).</summary>
        public static object NoValue(XDIFObjectBase xdifObject)
        {
            return xlError.xlErrNA;
        }

        /// <summary>The user values with their cell references qualified by the sheet's name.</summary>
        public static ICollection<string> FullyQualifyReferences(IEnumerable<string> userValues, string worksheetName)
        {
            if (userValues == null) return new List<string>();
            return userValues.Select(value => value != null && ExcelReferenceManager.ContainsReference(value) && ExcelReferenceManager.IsUnqualifiedReference(value)
                ? ExcelReferenceManager.FullyQualifyReference(value, worksheetName)
                : value).ToList();
        }

        /// <summary>
        /// Makes the list hold one value a visible parameter and then filterCount filter values:
        /// missing values are added empty, extra ones dropped.
        /// </summary>
        public static void ResizeUserValuesCollection(IList<string> userValues, IEnumerable<Parameter> parameters, int filterCount)
        {
            if (userValues == null) return;
            var count = (parameters == null ? 0 : parameters.Count(p => p.IsVisible)) + filterCount;
            while (userValues.Count < count) userValues.Add(string.Empty);
            while (userValues.Count > count) userValues.RemoveAt(userValues.Count - 1);
        }

        /// <summary>
        /// Puts values saved in the order of parameterNames (the names stored with the object) in
        /// the order of the parameters now, then the filterCount filter values after them.
        /// </summary>
        public static void FixUserValuesCollection(IList<string> userValues, IEnumerable<Parameter> parameters, IEnumerable<string> parameterNames, int filterCount)
        {
            if (userValues == null || parameters == null) return;
            var names = (parameterNames ?? Enumerable.Empty<string>()).ToList();
            var visible = parameters.Where(p => p.IsVisible).ToList();
            var saved = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < names.Count && i < userValues.Count; i++)
            {
                if (names[i] != null && !saved.ContainsKey(names[i])) saved[names[i]] = userValues[i];
            }
            var filters = userValues.Skip(names.Count > 0 ? names.Count : visible.Count).Take(filterCount).ToList();
            var ordered = names.Count > 0
                ? visible.Select(p => saved.TryGetValue(p.Name, out var value) ? value : string.Empty).ToList()
                : userValues.Take(visible.Count).ToList();
            userValues.Clear();
            foreach (var value in ordered) userValues.Add(value);
            while (userValues.Count < visible.Count) userValues.Add(string.Empty);
            foreach (var value in filters) userValues.Add(value);
            while (userValues.Count < visible.Count + filterCount) userValues.Add(string.Empty);
        }
    }
}
