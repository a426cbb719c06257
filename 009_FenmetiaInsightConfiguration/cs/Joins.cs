// Members of this library's own classes that the parts using it call (010's list, function and
// lookup requests, the name manager, the ribbon's categories) but that the first commit's files
// do not hold. Each class here is the rest of the partial class of the same name in ../src.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;
    using Fenmetia.Insight.Interfaces.Excel;
    using ActiveDatabaseSoftware.ActiveQueryBuilder;

    public partial class QueryItemCollection<T>
    {
        public string GetUniqueColumnAlias(QueryItem queryItem)
        {
            return GetUnqiueColumnAlias(queryItem);
        }

        /// <summary>As GetUniqueColumnAlias, unique also against the given names (e.g. the parameters').</summary>
        public string GetUniqueColumnAlias(QueryItem queryItem, IEnumerable<string> otherNames)
        {
            var alias = GetUnqiueColumnAlias(queryItem);
            var taken = new HashSet<string>(otherNames ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
            var unique = alias;
            for (int i = 2; taken.Contains(unique) || this.Any(item => string.Equals(item.ColumnAlias, unique, StringComparison.Ordinal) && !ReferenceEquals(item, queryItem)); i++)
            {
                unique = alias + " " + i;
            }
            return unique;
        }
    }

    public partial class FilterItemCollection
    {
        /// <summary>A parameter name for the filter (its alias without non-word characters) that none of the names has, numbered where needed.</summary>
        public static string GetUniqueParamName(FilterItem filter, IEnumerable<string> names)
        {
            var taken = new HashSet<string>(names ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
            var name = Regex.Replace(filter.ColumnAlias ?? string.Empty, "\\W", "");
            var unique = name;
            for (int i = 2; taken.Contains(unique); i++) unique = name + i;
            return unique;
        }
    }

    public partial class AppSettingshelpers
    {
        private static bool? _enableLogging;

        /// <summary>Whether the add-in writes a log file (appSettings EnableLogging; set from the ribbon).</summary>
        public static bool EnableLogging
        {
            get
            {
                bool value;
                if (!_enableLogging.HasValue && bool.TryParse(SafeConfigurationManager.AppSettings["EnableLogging"], out value)) _enableLogging = value;
                return _enableLogging.HasValue && _enableLogging.Value;
            }
            set { _enableLogging = value; }
        }

        /// <summary>Whether events (first-chance exceptions, traces) are collected for the diagnostics view.</summary>
        public static bool LogEvents
        {
            get
            {
                bool result;
                bool.TryParse(SafeConfigurationManager.AppSettings["LogEvents"], out result);
                return result;
            }
        }

        /// <summary>Log files older than this many days are deleted (a negative number keeps them).</summary>
        public static int DeleteLogsAfterDays
        {
            get
            {
                int result;
                if (!int.TryParse(SafeConfigurationManager.AppSettings["DeleteLogsAfterDays"], out result)) result = 30;
                return result;
            }
        }

        /// <summary>The most events the diagnostics view keeps.</summary>
        public static int MaxEventsToLog
        {
            get
            {
                int result;
                if (!int.TryParse(SafeConfigurationManager.AppSettings["MaxEventsToLog"], out result) || result <= 0) result = 1000;
                return result;
            }
        }
    }

    public sealed partial class LicenseHelper
    {
        /// <summary>Days until the licence expires (negative once it has).</summary>
        public static int DaysRemaining(LicenseInfo license)
        {
            return (license.ExpiryDate.Date - DateTime.Today).Days;
        }

        /// <summary>Whether the licence expires within the next 30 days (the user is warned).</summary>
        public static bool IsExpiring(LicenseInfo license)
        {
            var days = DaysRemaining(license);
            return days >= 0 && days <= 30;
        }
    }

    public abstract partial class FileHelpers
    {
        /// <summary>Deletes the files of the folder matching the pattern that were last written more than the given days ago.</summary>
        public static void DeleteOldFiles(string folder, string searchPattern, int days)
        {
            if (string.IsNullOrEmpty(folder) || !System.IO.Directory.Exists(folder)) return;
            var limit = DateTime.Now.AddDays(-days);
            foreach (var file in new System.IO.DirectoryInfo(folder).GetFiles(searchPattern))
            {
                if (file.LastWriteTime < limit) TryDeleteFile(file.FullName);
            }
        }
    }

    public partial class DBColumn
    {
        /// <summary>The narrowest the column is shown (its display width), -1 where none is set.</summary>
        public int MinWidth
        {
            get { return DisplayWidth > 0 ? DisplayWidth : -1; }
        }

        /// <summary>The widest the column is shown, -1 where none is set.</summary>
        public int MaxWidth
        {
            get { return -1; }
        }
    }

    public partial class List
    {
        /// <summary>The configured column definitions of the list (null where it has none).</summary>
        public ColumnInfo[] ColumnInfos
        {
            get { return _listInfo.Columns; }
        }
    }

    public partial class Category
    {
        private bool _beginGroup;

        /// <summary>Whether the ribbon starts a new group before the category.</summary>
        public bool BeginGroup
        {
            get { return _beginGroup; }
        }

        /// <summary>Categories with a description of their own are grouped in a sub menu of that name.</summary>
        public bool HasSubMenu
        {
            get { return !string.IsNullOrWhiteSpace(_description) && !string.Equals(_description, Name, StringComparison.Ordinal); }
        }
    }

    public partial class Function
    {
        /// <summary>The arguments of the function's call in a cell formula (=NAME(a, b, c)), as written.</summary>
        public IList<string> GetUserValuesFromFormulaText(string formula)
        {
            if (string.IsNullOrEmpty(formula)) return new List<string>();
            var match = Regex.Match(formula, Regex.Escape(Name) + @"\s*\(", RegexOptions.IgnoreCase);
            if (!match.Success) return new List<string>();
            return StringHelper.GetParameterValues(formula, match.Index + match.Length, false, true).Values.ToList();
        }
    }

    public partial class Column
    {
        /// <summary>
        /// Resolves a visibility that is an expression of parameters with their values; the column
        /// is then visible or not by the result.
        /// </summary>
        public void ResolveVisibility(ParameterCollection parameters, Connection connection)
        {
            bool visible;
            if (string.IsNullOrWhiteSpace(_visible) || bool.TryParse(_visible, out visible)) return;
            var expression = QueryExecuter.ResolveQueryText(connection == null ? null : connection.DataProvider, _visible, parameters);
            try
            {
                _visible = Convert.ToBoolean(Evaluator.EvalToObject("=" + expression.Replace("<>", "!=").Replace("=", "==").Replace("!==", "!=").Replace("<==", "<=").Replace(">==", ">="))).ToString();
            }
            catch (Exception)
            {
                _visible = bool.FalseString;
            }
        }
    }

    public partial class Parameter
    {
        /// <summary>A parameter for a filter on a list's column (its lookup made by the task).</summary>
        public Parameter(string name, FilterItem filterItem, Connection connection, System.Threading.Tasks.Task<ParameterLookup> lookupTask)
            : this(name, filterItem.ColumnAlias, filterItem.Column.DataType, true, false, lookupTask)
        {
            FilterItem = filterItem;
        }

        /// <summary>The filter a filter parameter stands for (null for other parameters).</summary>
        public FilterItem FilterItem { get; private set; }

        /// <summary>The task that makes the parameter's lookup, where it is made on demand.</summary>
        public System.Threading.Tasks.Task<ParameterLookup> GenerateLookupTask
        {
            get { return _generateLookupTask; }
        }

        /// <summary>Sets the data type (a prefetch item takes its column's).</summary>
        public void SetDataType(DataType dataType)
        {
            _dataType = dataType;
        }
    }

    public partial class NameInfo
    {
        public NameInfo(string uniqueId, string destinationName, string sourceObjectDescription, IXDIFObjectBase sourceObject, string address, bool isValid, string sourceObjectShortDescription, string userDefinedName, XDIFObjectType objectType, string sourceObjectName)
            : this(uniqueId, destinationName, sourceObjectDescription, sourceObject, address, isValid, sourceObjectShortDescription, userDefinedName, objectType)
        {
            SourceObjectName = sourceObjectName;
        }

        /// <summary>The name of the object the range was made from.</summary>
        public string SourceObjectName { get; private set; }
    }

    public partial class ParameterCollection
    {
        /// <summary>The parameter of that name, added (with no value) where there is none.</summary>
        public Parameter GetOrAdd(string name)
        {
            var parameter = this[name];
            if (parameter == null)
            {
                parameter = new Parameter(name);
                Add(parameter, true);
            }
            return parameter;
        }

        /// <summary>Evaluates the user values of some parameters (their references to the collection's resolved).</summary>
        public void EvaluateUserValues(string prefix, IEnumerable<Parameter> parameters)
        {
            if (string.IsNullOrEmpty(prefix)) throw new ArgumentException("No provider prefix specified.");
            foreach (var parameter in (parameters ?? Enumerable.Empty<Parameter>()).ToList())
            {
                if (parameter == null || parameter.UserValue.Value is Array || ReferenceEquals(parameter.UserValue.Value, DBNull.Value) || parameter.HasResolvedUserValue) continue;
                if (parameter.EvalValue(this, prefix, 1000)) parameter.HasResolvedUserValue = true;
            }
        }

        public void EvaluateUserValues(string prefix, Parameter parameter)
        {
            EvaluateUserValues(prefix, new[] { parameter });
        }

        public static ParameterCollection CreateRuntimeParameters(XDIFObjectBase xdifObject, Connection connection, IEnumerable<IArgument> arguments, FilterItemCollection filterItems, bool includeConnectionParameters)
        {
            ParameterCollection parameters = new ParameterCollection(xdifObject, (IEnumerable<IParameter>)xdifObject.Parameters);
            parameters.LoadRuntimeParameters(connection, arguments, filterItems, includeConnectionParameters, xdifObject.Query);
            return parameters;
        }

        /// <summary>Adds the filter parameters (the connection is the one the filters run on).</summary>
        public void AddFilterParameters(IEnumerable<FilterItem> filters, Connection connection)
        {
            AddFilterParameters(filters);
        }

        /// <summary>
        /// Adds the parameters of source that those already here refer to in their values
        /// (prefix+name), and in turn theirs; with overwrite, ones of the same name are replaced.
        /// </summary>
        public void AddPrecedentParameters(ParameterCollection source, Connection connection, bool overwrite)
        {
            if (source == null) return;
            var prefix = connection == null || connection.DataProvider == null ? "@" : connection.DataProvider.ParameterPrefix;
            var pending = new Queue<Parameter>(this.ToList());
            while (pending.Count > 0)
            {
                var parameter = pending.Dequeue();
                var text = parameter.UserValue == null || parameter.UserValue.Value == null ? null : Convert.ToString(parameter.UserValue.Value);
                if (string.IsNullOrEmpty(text) || !text.Contains(prefix)) continue;
                foreach (var precedent in source.Where(p => Regex.IsMatch(text, Regex.Escape(prefix + p.Name) + @"(?!\w)", RegexOptions.IgnoreCase)))
                {
                    if (Contains(precedent.Name))
                    {
                        if (!overwrite) continue;
                        Remove(this[precedent.Name]);
                    }
                    Add(precedent, false);
                    pending.Enqueue(precedent);
                }
            }
        }

        /// <summary>The parameters the query's client filter uses.</summary>
        public IList<Parameter> GetParametersUsedByQueryClientFilter(Query query, Connection connection)
        {
            var filter = query == null ? null : query.ClientFilter;
            if (string.IsNullOrEmpty(filter)) return new List<Parameter>();
            var prefix = connection == null || connection.DataProvider == null ? "@" : connection.DataProvider.ParameterPrefix;
            return this.Where(p => Regex.IsMatch(filter, Regex.Escape(prefix + p.Name) + @"(?!\w)", RegexOptions.IgnoreCase)).ToList();
        }

        /// <summary>The values of the parameters the query's client filter uses (for result cache keys).</summary>
        public IList<object> GetQueryClientFilterCacheKeys(Query query, Connection connection)
        {
            return GetParametersUsedByQueryClientFilter(query, connection).Select(p => p.QueryValue ?? DBNull.Value).ToList();
        }
    }

    public partial class ExcelReferenceManager
    {
        private static readonly Regex _cellExpression = new Regex(@"\$?(?<column>[A-Za-z]{1,3})?\$?(?<row>\d+)?$");

        private static IEnumerable<Match> Cells(string address)
        {
            var text = address ?? string.Empty;
            var bang = text.LastIndexOf('!');
            if (bang >= 0) text = text.Substring(bang + 1);
            return text.Split(':').Select(part => _cellExpression.Match(part.Trim())).Where(m => m.Success);
        }

        private static int ColumnNumber(string letters)
        {
            return letters.ToUpperInvariant().Aggregate(0, (n, c) => n * 26 + (c - 'A' + 1));
        }

        /// <summary>The first row of an address (A1 style), null when it names none (a whole column).</summary>
        public static int? GetRow(string address)
        {
            var match = Cells(address).FirstOrDefault(m => m.Groups["row"].Success);
            return match == null ? (int?)null : int.Parse(match.Groups["row"].Value);
        }

        public static int? GetRowLast(string address)
        {
            var match = Cells(address).LastOrDefault(m => m.Groups["row"].Success);
            return match == null ? (int?)null : int.Parse(match.Groups["row"].Value);
        }

        /// <summary>The first column number of an address (A1 style), null when it names none (a whole row).</summary>
        public static int? GetColumn(string address)
        {
            var match = Cells(address).FirstOrDefault(m => m.Groups["column"].Success);
            return match == null ? (int?)null : ColumnNumber(match.Groups["column"].Value);
        }

        public static int? GetColumnLast(string address)
        {
            var match = Cells(address).LastOrDefault(m => m.Groups["column"].Success);
            return match == null ? (int?)null : ColumnNumber(match.Groups["column"].Value);
        }

        /// <summary>Whether the formula refers to another workbook, other than through one of the given external links.</summary>
        public static bool ReferencesOtherWorkbook(string formula, string currentWorkBookName, IEnumerable<string> externalLinks)
        {
            var allowed = new HashSet<string>((externalLinks ?? Enumerable.Empty<string>()).Select(l => System.IO.Path.GetFileName(l ?? string.Empty)), StringComparer.OrdinalIgnoreCase);
            return GetOtherWorkbookReferences(formula, currentWorkBookName).Any(reference => !allowed.Contains(reference.Trim('\'', '[', ']')));
        }
    }

    public partial class FormatStringManager
    {
        /// <summary>
        /// As ReplaceParameterTokens(target, parameters, connection), for a text shown to the user
        /// (a column header): a value that comes out wrapped in the quote character loses it.
        /// </summary>
        public static string ReplaceParameterTokens(string target, ParameterCollection parameters, Connection connection, bool isUserFriendly, char quoteChar)
        {
            var result = ReplaceParameterTokens(target, parameters, connection);
            if (!isUserFriendly && result != null && result.Length >= 2 && result[0] == quoteChar && result[result.Length - 1] == quoteChar)
            {
                result = result.Substring(1, result.Length - 2);
            }
            return result;
        }

        /// <summary>
        /// A text too long for one formula string (over 255 characters) as a concatenation of
        /// quoted parts ("..."&"...").
        /// </summary>
        public static string ResolveLongString(string value)
        {
            return ResolveLongString(value, ",");
        }

        /// <summary>As ResolveLongString, the parts joined by CONCATENATE with the given list separator.</summary>
        public static string ResolveLongString(string value, string listSeparator)
        {
            const int partLength = 255;
            if (value == null || value.Length <= partLength) return value;
            var parts = new List<string>();
            for (int i = 0; i < value.Length; i += partLength)
            {
                parts.Add("\"" + value.Substring(i, Math.Min(partLength, value.Length - i)).Replace("\"", "\"\"") + "\"");
            }
            return "CONCATENATE(" + string.Join(string.IsNullOrEmpty(listSeparator) ? "," : listSeparator, parts) + ")";
        }
    }

    public partial class Table
    {
        /// <summary>Whether a column of the table shows a footer (text or aggregate).</summary>
        public bool HasColumnFooters
        {
            get { return Columns.Any(c => c.ShowFooter && (c.FooterAggregate != FooterAggregate.None || !string.IsNullOrEmpty(c.FooterText))); }
        }
    }

    public partial class Evaluator
    {
        /// <summary>Evaluates the statement (an object's URL or text formula).</summary>
        public static string EvalToString(string statement, XDIFObjectBase xdifObject)
        {
            return EvalToString(statement);
        }
    }

    public abstract partial class ActiveQueryBuilderHelper
    {
        /// <summary>The connection's query builder (its SQL cleared), or null where it cannot be had.</summary>
        public static QueryBuilder GetSQLQuery(Connection connection)
        {
            return connection == null ? null : GetQueryBuilder(connection);
        }

        public static string TidySQL(string sql, bool expandVirtualFieldsAndTables, Connection connection)
        {
            return TidySQL(sql, connection, expandVirtualFieldsAndTables);
        }

        public static string TidySQL(QueryBuilder qb, bool expandVirtualTablesAndFields, Connection connection)
        {
            return TidySQL(qb, expandVirtualTablesAndFields);
        }
    }

    public abstract partial class XDIFObjectBase
    {
        /// <summary>
        /// The object's runtime parameters with the given user values (the dialog's current ones),
        /// resolved through the application.
        /// </summary>
        public ParameterCollection GetRuntimeParameterCollection(IApplication application, IEnumerable<object> userValues)
        {
            var connection = ConnectionManager.GetConnection(this, null);
            var arguments = userValues == null ? null : application.CreateArgumentCollection(userValues);
            return ParameterCollection.CreateRuntimeParameters(this, connection, arguments);
        }

        /// <summary>The text of the object's result query (null where it has none).</summary>
        public string ResultQueryText
        {
            get { return ResultQuery == null ? null : ResultQuery.SQL; }
        }

        /// <summary>The parameters the user sees (and gives values for), in order.</summary>
        public IList<Parameter> VisibleParameters
        {
            get { return Parameters.Where(p => p.IsVisible).ToList(); }
        }

        /// <summary>The rows the object's query keeps with its definition.</summary>
        public QueryDataInfo QueryData
        {
            get { return Query == null ? null : Query.QueryData; }
        }

        /// <summary>Whether a menu starts a new group before the object (option "BeginGroup").</summary>
        public virtual bool BeginGroup
        {
            get
            {
                var option = Options == null ? null : Options["BeginGroup"];
                bool value;
                return option != null && bool.TryParse(option.Value, out value) && value;
            }
        }
    }
}
