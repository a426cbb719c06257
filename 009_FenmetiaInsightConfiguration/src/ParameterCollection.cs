/*
 * Holds a configuration object's parameters, turns positional Excel arguments into typed user
 * values, resolves those into query values, and derives cache keys from them. The factory methods
 * copy the object's own parameters, then LoadRuntimeParameters runs a fixed sequence: defaults,
 * filter parameters, user arguments, query parameters, connection parameters (runtime sets only),
 * a second defaults pass, evaluation, and finally substitutions into QueryValue. Arguments are
 * matched by position to visible parameters in collection order, and Add keeps that order through
 * GetInsertPosition. lastCheckedQuery and lastResult remember the outcome of
 * GetParametersUsedByQuery for one Query instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic.CompilerServices;
using Fenmetia.Insight.Interfaces.Excel;

namespace Fenmetia.Insight.Configuration
{
    public partial class ParameterCollection : NamedConfigurationNodeCollection<Parameter>, System.ICloneable
    {
        /// <summary>
        /// Query instance whose used-parameter list is held in lastResult; GetParametersUsedByQuery
        /// compares it by reference and, on a match, returns lastResult without scanning again.
        /// </summary>
        private Query lastCheckedQuery;
        private IList<Parameter> lastResult;

        /// <summary>
        /// Passes null arguments, so only default values and the later evaluation steps fill the
        /// user values.
        /// </summary>
        public static ParameterCollection CreateRuntimeParameters(XDIFObjectBase xdifObject, Connection connection)
        {
            return CreateRuntimeParameters(xdifObject, connection, (IEnumerable<IArgument>)null);
        }

        public static ParameterCollection CreateRuntimeParameters(XDIFObjectBase xdifObject, Connection connection, IEnumerable<IArgument> arguments)
        {
            return CreateRuntimeParameters(xdifObject, connection, arguments, (FilterItemCollection)null);
        }

        /// <summary>
        /// Builds a collection from the object's own parameters, then loads it with connection
        /// parameters included and the object's own Query merged in.
        /// </summary>
        public static ParameterCollection CreateRuntimeParameters(XDIFObjectBase xdifObject, Connection connection, IEnumerable<IArgument> arguments, FilterItemCollection filterItems)
        {
            ParameterCollection parameters = new ParameterCollection(xdifObject, (IEnumerable<IParameter>)xdifObject.Parameters);
            parameters.LoadRuntimeParameters(connection, arguments, filterItems, true, xdifObject.Query);
            return parameters;
        }

        /// <summary>
        /// Order matters here. Defaults are written first so that user arguments can overwrite
        /// them. Filter parameters are added before the arguments are mapped, so they take part in
        /// positional matching if they are visible. The second defaults pass runs after all merges
        /// so it can fill what is still empty. Evaluation must finish before SetQueryValues,
        /// because SetQueryValues reads the resolved UserValue.
        /// </summary>
        private void LoadRuntimeParameters(Connection connection, IEnumerable<IArgument> arguments, FilterItemCollection filterItems, bool includeConnectionParameters, Query query)
        {
            DefaultUserValues();
            if (filterItems != null)
            {
                AddFilterParameters(filterItems);
            }

            if (arguments != null)
            {
                SetUserValues(arguments);
            }

            if (query != null)
            {
                // Query parameters whose name already exists are merged into the existing entry,
                // and the others are added. MergeWith receives a new collection built by Clone.
                MergeWith(query.Parameters.Clone());
            }

            if (includeConnectionParameters)
            {
                AddRange(connection.Parameters, true);
            }

            // Second pass: fills only user values that are still null, and this time includes
            // required parameters. Values set by arguments or merges are kept.
            DefaultUserValues(false, true);
            // The provider's ParameterPrefix must be non-empty, or EvaluateUserValues throws an
            // ArgumentException.
            EvaluateUserValues(connection.DataProvider.ParameterPrefix);
            SetQueryValues(ConfigurationManager.Instance.SubstitutionInfos);
        }

        public static ParameterCollection CreateUserParameters(XDIFObjectBase xdifObject, Connection connection)
        {
            return CreateUserParameters(xdifObject, connection, (ICollection<IArgument>)null);
        }

        public static ParameterCollection CreateUserParameters(XDIFObjectBase xdifObject, Connection connection, ICollection<IArgument> arguments)
        {
            return CreateUserParameters(xdifObject, connection, arguments, (FilterItemCollection)null);
        }

        /// <summary>
        /// Same pipeline as CreateRuntimeParameters, except that connection parameters are not
        /// added.
        /// </summary>
        public static ParameterCollection CreateUserParameters(XDIFObjectBase xdifObject, Connection connection, ICollection<IArgument> arguments, FilterItemCollection filterItems)
        {
            ParameterCollection runtimeParameters = new ParameterCollection(xdifObject, (IEnumerable<IParameter>)xdifObject.Parameters);
            runtimeParameters.LoadRuntimeParameters(connection, arguments, filterItems, false, xdifObject.Query);
            return runtimeParameters;
        }

        public ParameterCollection()
        {
            lastCheckedQuery = null;
        }

        public ParameterCollection(INamedConfigurationNode parent)
            : base((IConfigurationNode)parent)
        {
            lastCheckedQuery = null;
        }

        /// <summary>
        /// Each source parameter is wrapped in a new Parameter and goes through the overridden Add,
        /// so the final order comes from GetInsertPosition rather than from the input order. A null
        /// sequence leaves the collection empty.
        /// </summary>
        public ParameterCollection(INamedConfigurationNode parent, IEnumerable<IParameter> @params)
            : this(parent)
        {
            if (@params != null)
            {
                foreach (IParameter param in @params)
                    Add(new Parameter(param));
            }
        }

        public ParameterCollection(INamedConfigurationNode parent, IEnumerable<IParameterBase> @params)
            : this(parent)
        {
            if (@params != null)
            {
                foreach (IParameterBase param in @params)
                    Add(new Parameter(param));
            }
        }

        /// <summary>
        /// True as soon as one parameter has a non-empty PrefetchItem; the scan stops at the first
        /// match.
        /// </summary>
        public bool HasPrefetchItems
        {
            get
            {
                foreach(Parameter param in this)
                {
                    if (!string.IsNullOrEmpty(param.PrefetchItem))
                        return true;
                }
                return false;
            }
        }

        public Parameter this[string name, bool ignorePrefix]
        {
            get
            {
                if (ignorePrefix)
                    return this.Where(p => name.EndsWith(p.Name)).OrderBy(p => Math.Abs(p.Name.Length - name.Length)).Select(p => p).FirstOrDefault();
                else
                    return this[name];
            }
        }
        /// <summary>
        /// Null unless the collection's parent is a Function.
        /// </summary>
        public Function Function
        {
            get { return Parent is Function ? ((Function)Parent) : null; }
        }
        /// <summary>
        /// Hides the inherited Parent by reading it through the base collection type.
        /// </summary>
        public new IConfigurationNode Parent { get { return ((ConfigurationNodeCollection<Parameter>)this).Parent; } }

        /// <summary>
        /// True when any parameter is a row or column index. Those parameters get their QueryValue
        /// from SetRowIndex and SetColumnIndex.
        /// </summary>
        public bool HasRowOrColumnIndex
        {
            get
            {
                foreach (Parameter parameter in this)
                {
                    if (parameter.Type == ParameterType.ColumnIndex || parameter.Type == ParameterType.RowIndex)
                        return true;
                }
                return false;
            }
        }

        #region Public Methods

        /// <summary>
        /// A null item throws an ArgumentException rather than an ArgumentNullException. Items with
        /// a null Name are inserted into the list but not into Index.
        /// </summary>
        public override void Add(Parameter item, bool setParent = true)
        {
            if (item == null)
                throw new ArgumentException("Item cannot be null", nameof(item));
            // When a name is already indexed, the first item keeps the Index entry. A later item
            // with the same name still enters the list but cannot be reached by name, and skipping
            // the key also avoids a duplicate-key exception.
            if (item.Name != null && !Index.ContainsKey(item.Name))
                Index.Add(item.Name, item);

            if (setParent)
                item.SetParent(this);

            // Insert into proper position in list
            int insertPosition = GetInsertPosition(item);
            // A position at or past the end is handled by appending through the base Add.
            if (insertPosition < Count)
                base.Insert(insertPosition, item);
            else
                base.Add(item, true);
        }

        /// <summary>
        /// Re-places an item whose sort position may have changed: it is removed and re-added so
        /// that GetInsertPosition runs again. With fewer than two items the position cannot change,
        /// so nothing is done. The item must be non-null and already parented to this collection.
        /// </summary>
        internal void HandleItemReorder(Parameter item)
        {
            DebugUtilities.Requires<ArgumentNullException>(item != null);
            DebugUtilities.Requires<ArgumentException>(item.Parent == this);
            if (this.HasAtLeast(2))
            {
                base.Remove(item);
                Add(item, true);
            }
        }

        /// <summary>
        /// Compares names case-insensitively and ordinally, and returns the first match or null.
        /// </summary>
        public Parameter GetByDisplayName(string displayName)
        {
            return this.Select(item => item).Where(item => item.DisplayName.Equals(displayName, StringComparison.OrdinalIgnoreCase)).FirstOrDefault();
        }

        /// <summary>
        /// Wraps raw objects into arguments through the Excel application, then applies the
        /// argument-based validation.
        /// </summary>
        public void Validate(IEnumerable<object> userValues)
        {
            Validate((IEnumerable<IArgument>)ExcelProviders.Application.CreateArgumentCollection(userValues));
        }

        /// <summary>
        /// Argument i is checked against the i-th visible parameter. Arguments beyond the visible
        /// count are ignored, and visible parameters without an argument are not checked. For
        /// example, with visible [A, B, C] and two arguments, C is skipped. Null, Excel-error (from
        /// either application) and missing arguments are skipped too. The first value that fails
        /// ConvertValidate throws an InsightException.
        /// </summary>
        public void Validate(IEnumerable<IArgument> userValues)
        {
            var sortedParams = this.Where(p => p.IsVisible).ToList();
            foreach (Parameter parameter in sortedParams)
            {
                // Position in the visible list, which equals the loop position unless the same
                // Parameter instance appears twice.
                int index = sortedParams.IndexOf(parameter);
                if (index < userValues.Count() && userValues.ElementAtOrDefault(index).Value != null)
                {
                    if (!ExcelProviders.Application.IsError(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value)))
                    {
                        if (!ExcelProviders.HasThreadSafeApplication || !ExcelProviders.ThreadSafeApplication.IsError(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value)))
                        {
                            if (!userValues.ElementAtOrDefault(index).IsMissing)
                            {
                                if (! DataTypeConvertor.ConvertValidate(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value), parameter.DataType))
                                {
                                    throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\ListsAndTables", "Parameter_Value_Not_Valid"), userValues.ElementAtOrDefault(index).Value.ToString(), parameter.DisplayName, parameter.DataType));
                                }
                            }
                        }
                    }

                }
            }

        }

        /// <summary>
        /// Uses the same positional mapping as SetUserValues, but rawValues, read at the same
        /// index, decides how collection arguments are converted. Arguments that are null, errors
        /// or missing leave the current user value in place. Always returns true.
        /// </summary>
        public bool SetValuesForFillRange(IEnumerable<IArgument> userValues, IEnumerable<string> rawValues)
        {
            List<Parameter> sortedParams = this.Where(p => p.IsVisible).ToList();
            int lastIndex = sortedParams.Count - 1;

            for (int index = 0; index <= lastIndex; ++index)
            {
                if (index < userValues.Count())
                {
                    IArgument argument = userValues.ElementAtOrDefault(index);
                    if(argument.Value != null && !ExcelProviders.Application.IsError(RuntimeHelpers.GetObjectValue(argument.Value)))
                    {
                        if (!ExcelProviders.HasThreadSafeApplication || !ExcelProviders.ThreadSafeApplication.IsError(RuntimeHelpers.GetObjectValue(argument.Value)))
                        {
                            if (!argument.IsMissing)
                            {
                                Parameter parameter = sortedParams[index];
                                // DBNull is stored as is, without conversion.
                                if (argument.Value == DBNull.Value)
                                    parameter.UserValue.Value = DBNull.Value;
                                else
                                {
                                    // When the raw text is not enclosed in braces, null entries
                                    // are removed from the collection and the remainder is
                                    // converted as an array. Braced raw text such as {1,2} falls
                                    // through to the branches below, where the whole value is
                                    // converted.
                                    if (argument.Value is ICollection<object> && !(rawValues.ElementAtOrDefault(index).StartsWith("{") && rawValues.ElementAtOrDefault(index).EndsWith("}")))
                                        parameter.UserValue.Value = RuntimeHelpers.GetObjectValue(DataTypeConvertor.Convert(((ICollection<object>)argument.Value).Where(obj => obj != null).ToArray(), parameter.DataType));
                                    else if (parameter.DataType == Fenmetia.Insight.Interfaces.Excel.DataType.SingleValue && UserValuesManager.IsError(RuntimeHelpers.GetObjectValue(argument.Value), true))
                                        parameter.UserValue.Value = RuntimeHelpers.GetObjectValue(DataTypeConvertor.Convert(RuntimeHelpers.GetObjectValue(UserValuesManager.ResolveError(RuntimeHelpers.GetObjectValue(argument.Value))), parameter.DataType));
                                    else
                                        parameter.UserValue.Value = RuntimeHelpers.GetObjectValue(DataTypeConvertor.Convert(RuntimeHelpers.GetObjectValue(argument.Value), parameter.DataType));
                                }

                                parameter = null;
                            }
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Maps argument i to the i-th visible parameter and converts it to that parameter's
        /// DataType. Null, error and missing arguments leave the existing value, such as a default,
        /// untouched. Unlike SetValuesForFillRange, collections are converted whole. Always returns
        /// true.
        /// </summary>
        public bool SetUserValues(IEnumerable<IArgument> userValues)
        {
            List<Parameter> sortedParams = this.Where(p => p.IsVisible).ToList();
            foreach(Parameter param in sortedParams)
            {
                int index = sortedParams.IndexOf(param);
                if (index < userValues.Count() && userValues.ElementAtOrDefault(index).Value != null && !ExcelProviders.Application.IsError(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value)))
                {
                    if (!ExcelProviders.HasThreadSafeApplication || !ExcelProviders.ThreadSafeApplication.IsError(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value)))
                    {
                        if (!userValues.ElementAtOrDefault(index).IsMissing)
                        {
                            Parameter parameter = param;
                            if (userValues.ElementAtOrDefault(index).Value == DBNull.Value)
                                parameter.UserValue.Value = DBNull.Value;
                            else if (parameter.DataType == Fenmetia.Insight.Interfaces.Excel.DataType.SingleValue && UserValuesManager.IsError(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value), true))
                                parameter.UserValue.Value = RuntimeHelpers.GetObjectValue(DataTypeConvertor.Convert(RuntimeHelpers.GetObjectValue(UserValuesManager.ResolveError(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value))), parameter.DataType));
                            else
                                parameter.UserValue.Value = RuntimeHelpers.GetObjectValue(DataTypeConvertor.Convert(RuntimeHelpers.GetObjectValue(userValues.ElementAtOrDefault(index).Value), parameter.DataType));

                            parameter = null;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Produces one leading "R" plus one "R" per parameter, counting all parameters and not
        /// only visible ones; three parameters give "RRRR".
        /// </summary>
        public string ToXLLSignature()
        {
            var signature = "R";
            foreach (Parameter p in this)
                signature = signature + "R";
            return signature;
        }

        /// <summary>
        /// Joins each parameter's DisplayName, or its Name when DisplayName is empty, with ", ",
        /// for example "Region, Year". Hidden parameters are included.
        /// </summary>
        public string ToXLLArgumentDescription()
        {
            var description = "";
            var separator = "";
            foreach (var p in this)
            {
                if (!string.IsNullOrEmpty(p.DisplayName))
                    description = description + separator + p.DisplayName;
                else
                    description = description + separator + p.Name;
                separator = ", ";
            }

            return description;
        }

        public void DefaultUserValues()
        {
            DefaultUserValues(true, false);
        }

        /// <summary>
        /// A parameter is updated only when it has a DefaultValue, is not required (unless
        /// applyToRequired is set), and either overwriting is allowed or its current value is null.
        /// </summary>
        public void DefaultUserValues(bool overwriteCurrentValues, bool applyToRequired)
        {
            using (var enumerator = GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    Parameter p = enumerator.Current;
                    if (p.DefaultValue != null && (applyToRequired || !p.IsRequired) && (overwriteCurrentValues || p.UserValue.Value == null))
                    {
                        // The trimmed text is the fallback kept when a Numeric or Date parse
                        // fails, for example "abc" stays "abc". A numeric default " 42 " becomes
                        // 42.0, since double.TryParse accepts surrounding whitespace. The default
                        // branch replaces the trimmed text with the untrimmed DefaultValue.
                        p.UserValue.Value = p.DefaultValue.Trim();
                        switch (p.DataType)
                        {
                            case Fenmetia.Insight.Interfaces.Excel.DataType.Numeric:
                            {
                                if (double.TryParse(p.DefaultValue, out double result))
                                    p.UserValue.Value = result;

                                continue;
                            }
                            case Fenmetia.Insight.Interfaces.Excel.DataType.Date:
                            case Fenmetia.Insight.Interfaces.Excel.DataType.DateTime:
                            {
                                if (DateTime.TryParse(p.DefaultValue.ToString(), out DateTime result))
                                    p.UserValue.Value = result;

                                continue;
                            }
                            default:
                            {
                                p.UserValue.Value = p.DefaultValue;
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Overwrites every parameter that has a PreviewValue, required or not and whatever it
        /// currently holds. Numeric and date previews are parsed with the current culture, and the
        /// raw string is kept when parsing fails.
        /// </summary>
        public void DefaultPreviewUserValues()
        {
            using (var enumerator = GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    Parameter p = enumerator.Current;
                    if (p.PreviewValue != null)
                    {
                        p.UserValue.Value = p.PreviewValue;
                        switch (p.DataType)
                        {
                            case Fenmetia.Insight.Interfaces.Excel.DataType.Numeric:
                            {
                                if (double.TryParse(p.PreviewValue, out double result))
                                    p.UserValue.Value = result;

                                continue;
                            }
                            case Fenmetia.Insight.Interfaces.Excel.DataType.Date:
                            case Fenmetia.Insight.Interfaces.Excel.DataType.DateTime:
                            {
                                if (DateTime.TryParse(p.PreviewValue.ToString(), out DateTime result))
                                    p.UserValue.Value = result;

                                continue;
                            }
                            default:
                            {
                                p.UserValue.Value = p.PreviewValue;
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// True when any present, non-null value's text contains "*", "?" or a bracketed part. For
        /// example, "A[12]" counts, while "[x" does not.
        /// </summary>
        public bool AnyContainWildCards()
        {
            return this.Where
                   (
                       item =>
                       !item.UserValue.IsMissing && item.UserValue.Value != null &&
                       (item.UserValue.Value.ToString().Contains("*") ||
                        item.UserValue.Value.ToString().Contains("?") ||
                        Regex.IsMatch(item.UserValue.Value.ToString(), @"\[.*\]"))
                   ).Any();
        }

        /// <summary>
        /// Array values are marked resolved without evaluation. DBNull values and values already
        /// resolved are skipped. A value is marked resolved only when EvalValue returns true, so
        /// any other value is tried again on the next call.
        /// </summary>
        public void EvaluateUserValues(string prefix)
        {
            if (string.IsNullOrEmpty(prefix))
                throw new ArgumentException("No provider prefix specified.");

            foreach (Parameter param in this)
            {
                Parameter item = param;
                if (item.UserValue.Value is Array)
                {
                    item.HasResolvedUserValue = true;
                    continue;
                }

                if (!object.ReferenceEquals(item.UserValue.Value, DBNull.Value) && !item.HasResolvedUserValue)
                {
                    const int maxIterations = 1000;
                    try
                    {
                        if (item.EvalValue(this, prefix, maxIterations))
                            item.HasResolvedUserValue = true;
                    }
                    catch (ArgumentException ex)
                    {
                        // Records the exception in the Visual Basic runtime error state before it
                        // is examined or rethrown.
                        ProjectData.SetProjectError(ex);
                        // Only the iteration-limit failure, identified by its ParamName, is turned
                        // into an InsightException that points to a possible circular reference.
                        // All other ArgumentExceptions are rethrown unchanged.
                        if (string.Compare(ex.ParamName, "maxIterations", false) == 0)
                            throw new InsightException($"Unable to resolve the parameter value for {param.Name} after {maxIterations} iterations, possibly due to a circular reference.", ex);
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// Starts from an argument built from DefaultValue. It then finds the position of the
        /// same-named parameter among the visible ones and uses the argument at that position if it
        /// is present and non-null. A hidden parameter gives index -1 and keeps the default. For
        /// example, with visible [A, B], parameter B, and arguments [x, Missing], B's default is
        /// returned.
        /// </summary>
        public object GetParameterValue(Parameter param, IEnumerable<IArgument> arguments)
        {
            IArgument defaultArgumentValue = ExcelProviders.Application.CreateArgument(param.DefaultValue);
            int index = this.Where(p => p.IsVisible).Select(p => p).ToList().IndexOf(this[param.Name]);
            if (index >= 0 && index < arguments.Count())
            {
                IArgument userArgumentValue =  arguments.ElementAtOrDefault(index);
                if (!userArgumentValue.IsMissing && userArgumentValue.Value != null)
                    defaultArgumentValue = userArgumentValue;
            }

            return defaultArgumentValue.Value;
        }

        /// <summary>
        /// For each used parameter, adds its name followed by a value marker: Missing.Value for a
        /// missing user value, DBNull for a null QueryValue, and otherwise the QueryValue. The text
        /// of each snippet is appended after that. The order follows GetParametersUsedByQuery, with
        /// directly used parameters before those used only through snippets.
        /// </summary>
        public IEnumerable<object> GetQueryCacheKeys(Query query, Connection connection)
        {
            var keys = new List<object>();
            var usedParameters = GetParametersUsedByQuery(query, connection);
            foreach (Parameter param in usedParameters)
            {
                keys.Add(param.Name);
                if (param.UserValue.IsMissing)
                    keys.Add(Missing.Value);
                else if (param.QueryValue == null)
                    keys.Add(DBNull.Value);
                else
                    keys.Add(param.QueryValue);
            }

            if (query.Snippets != null)
            {
                foreach (var snippet in query.Snippets)
                {
                    var text = Snippet_GetSnippetText.GetSnippetText(snippet, connection.DataProvider, this);
                    keys.Add(text?.Text);
                }
            }

            return keys;
        }

        /// <summary>
        /// Covers only visible parameters and adds no names, so each key's meaning depends on its
        /// position.
        /// </summary>
        public IEnumerable<object> GetResultCacheKeys()
        {
            var keys = new List<object>();
            foreach (var param in this.Where(item => item.IsVisible))
            {
                if (param.UserValue.IsMissing)
                    keys.Add(Missing.Value);
                else if (param.QueryValue == null || param.QueryValue == DBNull.Value)
                    keys.Add(DBNull.Value);
                else if (param.Type == ParameterType.RowIndex || param.Type == ParameterType.ColumnIndex)
                {
                    // The parse result is ignored, so an unparsable index adds 0.
                    double.TryParse(param.QueryValue.ToString(), out double temp);
                    keys.Add(temp);
                }
                else
                    keys.Add(RuntimeHelpers.GetObjectValue(DataTypeConvertor.Convert(RuntimeHelpers.GetObjectValue(param.QueryValue), param.DataType)));
            }

            return keys;
        }

        public IList<Parameter> GetParametersUsedByQuery(Query query, Connection connection)
        {
            if (ReferenceEquals(query, lastCheckedQuery))
                return lastResult;
            else
            {
                string resolvedQueryText = query.ResolvedQueryText(connection.DataProvider.ParameterPrefix, this);
                var all = new List<Parameter>();
                if (!connection.DataProvider.CaseSensitive)
                    resolvedQueryText = resolvedQueryText.ToUpper();
                var used = new List<Parameter>();
                foreach (var param in this)
                {
                    string name = param.Name;
                    if (!connection.DataProvider.CaseSensitive)
                        name = name.ToUpper();
                    // The plain Contains check is a cheap pre-filter, and the regex then requires
                    // a word boundary after the name.
                    if (resolvedQueryText.Contains(connection.DataProvider.ParameterPrefix + name) &&
                             String_MatchesAny.CompiledRegexMatch(resolvedQueryText, connection.DataProvider.ParameterPrefix + name + @"\b"))
                        used.Add(param);
                    else if (resolvedQueryText.Contains(connection.DataProvider.ParameterPrefix + name + (connection.DataProvider.CaseSensitive ? "Array" : "ARRAY")) ||
                        resolvedQueryText.Contains(connection.DataProvider.ParameterPrefix + name + (connection.DataProvider.CaseSensitive ? "AndArray IS NOT NULL" : "ANDARRAY IS NOT NULL")) ||
                        resolvedQueryText.Contains(connection.DataProvider.ParameterPrefix + name + (connection.DataProvider.CaseSensitive ? "OrArray IS NOT NULL" : "ORARRAY IS NOT NULL")))
                        used.Add(param);
                    else
                        all.Add(param);
                }

                // Parameters not found in the text are checked against the query's snippets and
                // appended after the direct matches, and the result is then cached for this query.
                used.AddRange(all.GetParametersUsedBySnippets(query, connection));
                lastCheckedQuery = query;
                lastResult = used;
                return used;
            }
        }

        /// <summary>
        /// Each parameter adds at most one message, chosen by the first matching rule in the
        /// else-if chain. The array and value-count checks apply whether or not the parameter is
        /// required for the result.
        /// </summary>
        public List<string> ResultUserValueErrors()
        {
            var Errors = new List<string>();
            foreach (var param in this)
            {
                if (param.RequiredForResult && (param.UserValue.Value == null || param.UserValue.IsMissing || ReferenceEquals(param.UserValue.Value, DBNull.Value)))
                    Errors.Add(string.Format(ResourceHelper.GetString(@"Messages\General", "Param_Error_Required_Not_Provided"), param.DisplayName));
                else if ((ExcelProviders.Application.IsError(RuntimeHelpers.GetObjectValue(param.UserValue.Value)) || (ExcelProviders.HasThreadSafeApplication && ExcelProviders.ThreadSafeApplication.IsError(RuntimeHelpers.GetObjectValue(param.UserValue.Value)))) && param.RequiredForResult)
                    Errors.Add(string.Format(ResourceHelper.GetString(@"Messages\General", "Param_Error_Required_Error"), param.DisplayName));
                else if (!param.AllowMultipleValues && param.UserValue.Value is Array)
                    Errors.Add(string.Format(ResourceHelper.GetString(@"Messages\General", "Param_Error_Multiple_Values"), param.DisplayName));
                else if (param.UserValue.Value is ICollection && ((ICollection)param.UserValue.Value).Count > AppSettingshelpers.MaxValuesPerParameter)
                    Errors.Add(string.Format(ResourceHelper.GetString(@"Messages\General", "Param_Error_Too_Many_Values"), param.DisplayName));
            }

            return Errors;
        }

        /// <summary>
        /// A null or Excel-error value produces a message only when the parameter is required for
        /// prefetch.
        /// </summary>
        public IList<string> PrefetchUserValueErrors()
        {
            var Errors = new List<string>();

            foreach (var param in this)
            {
                if (param.UserValue.Value == null || ExcelProviders.Application.IsError(RuntimeHelpers.GetObjectValue(param.UserValue.Value)) || (ExcelProviders.HasThreadSafeApplication && ExcelProviders.ThreadSafeApplication.IsError(RuntimeHelpers.GetObjectValue(param.UserValue.Value))))
                {
                    if (param.RequiredForPrefetch)
                        Errors.Add("Parameter '" + param.Name + "' is required but the value is missing.");
                }
            }

            return Errors;
        }

        /// <summary>
        /// DBNull or Excel-error user values give a DBNull query value. SingleValue parameters, and
        /// Any parameters holding a string or an array, get text substitutions applied. All other
        /// values are copied unchanged.
        /// </summary>
        public void SetQueryValues(IEnumerable<SubstitutionInfo> subs)
        {
            foreach(Parameter param in this)
            {
                if (param.UserValue.Value == DBNull.Value ||
                    ExcelProviders.Application.IsError(RuntimeHelpers.GetObjectValue(param.UserValue.Value)) ||
                    (ExcelProviders.HasThreadSafeApplication && ExcelProviders.ThreadSafeApplication.IsError(RuntimeHelpers.GetObjectValue(param.UserValue.Value))))
                    param.QueryValue = DBNull.Value;
                else if (param.DataType == Fenmetia.Insight.Interfaces.Excel.DataType.SingleValue || (param.DataType == Fenmetia.Insight.Interfaces.Excel.DataType.Any && (param.UserValue.Value is string || param.UserValue.Value is Array)))
                {
                    // A null user value leaves QueryValue as it was before.
                    if (param.UserValue.Value != null)
                        param.QueryValue = RuntimeHelpers.GetObjectValue(ApplySubstitutions(RuntimeHelpers.GetObjectValue(param.UserValue.Value), subs));
                }
                else
                    param.QueryValue = RuntimeHelpers.GetObjectValue(param.UserValue.Value);
            }
        }

        /// <summary>
        /// Null is returned as null. For an object[,], every cell is processed recursively, and for
        /// other arrays only rank-1 elements are processed; any other rank is returned as an
        /// unchanged clone. Any other value becomes its ToString text with the substitutions
        /// applied in sequence, so with ("a","b") followed by ("b","c"), "a" ends as "c".
        /// </summary>
        private static object ApplySubstitutions(object input, IEnumerable<SubstitutionInfo> subs)
        {
            if (input == null)
                return null;

            object applySubstitutions = string.Empty;
            if (input is object[,])
            {
                // Working on a clone leaves the caller's user value array unchanged.
                object[,] copy = (object[,])((object[,])input).Clone();
                var upperBound1 = copy.GetUpperBound(0);
                var lowerBound1 = copy.GetLowerBound(0);
                for (var boundX = lowerBound1; boundX <= upperBound1; ++boundX)
                {
                    var upperBound2 = copy.GetUpperBound(1);
                    var lowerBound2 = copy.GetLowerBound(1);
                    for (var boundY = lowerBound2; boundY <= upperBound2; ++boundY)
                        copy[boundX, boundY] = RuntimeHelpers.GetObjectValue(ApplySubstitutions(RuntimeHelpers.GetObjectValue(copy[boundX, boundY]), subs));
                }

                applySubstitutions = copy;
            }
            else if (input is Array)
            {
                Array copy = (Array)((Array)input).Clone();
                if(copy.Rank == 1)
                {
                    var upperBound = copy.GetUpperBound(0);
                    var lowerBound = copy.GetLowerBound(0);
                    for (var index = lowerBound; index <= upperBound; ++index)
                        copy.SetValue(RuntimeHelpers.GetObjectValue(ApplySubstitutions(RuntimeHelpers.GetObjectValue(copy.GetValue(index)), subs)), index);
                }

                applySubstitutions = copy;
            }
            else if (!ReferenceEquals(input, string.Empty))
            {
                string inputstr = input.ToString();
                foreach (var sub in subs)
                {
                    // Each SubstitutionInfo.Text must be a non-empty string, since String.Replace
                    // rejects null or empty search text.
                    inputstr = inputstr.Replace(sub.Text, sub.ReplaceWith);
                    // Once the text is empty, no further replacement can change it, so the loop
                    // ends early.
                    if (string.Compare(inputstr, string.Empty, false) == 0)
                        break;
                }

                applySubstitutions = inputstr;
            }
            return applySubstitutions;
        }


        // ICloneable Implementation
        object ICloneable.Clone()
        {
            return Clone();
        }

        /// <summary>
        /// Builds a parentless collection and adds a Clone of each parameter through Add, so the
        /// order comes again from GetInsertPosition. The query cache fields start empty.
        /// </summary>
        public ParameterCollection Clone()
        {
            var ret = new ParameterCollection();
            foreach (var parameter in this)
                ret.Add(parameter.Clone());
            return ret;
        }

        /// <summary>
        /// Stores the zero-based index as a one-based double; 0 gives 1.0 on every RowIndex
        /// parameter.
        /// </summary>
        public void SetRowIndex(int value)
        {
            foreach (var parameter in this.Where(p => p.Type == ParameterType.RowIndex).Select(p => p))
                parameter.QueryValue = Convert.ToDouble(value + 1);
        }

        public void SetColumnIndex(int value)
        {
            foreach (var parameter in this.Where(p => p.Type == ParameterType.ColumnIndex).Select(p => p))
                parameter.QueryValue = Convert.ToDouble(value + 1);
        }

        /// <summary>
        /// The parameter name is the column alias with non-word characters removed, so "Order Date"
        /// becomes "OrderDate". The full alias is passed as the second constructor argument.
        /// </summary>
        public void AddFilterParameters(IEnumerable<FilterItem> filters)
        {
            foreach (FilterItem filter in filters)
            {
                string name = Regex.Replace(filter.ColumnAlias, "\\W", "");
                var parameter = new Parameter(name, filter.ColumnAlias, filter.Column.DataType, true, false);
                Add(parameter);
            }
        }

        /// <summary>
        /// A parameter with an existing name is merged into the existing entry, and one with a new
        /// name is added, which places it through GetInsertPosition.
        /// </summary>
        private void MergeWith(IEnumerable<Parameter> @params)
        {
            foreach (Parameter param in @params)
            {
                if (Contains(param.Name))
                    this[param.Name].MergeWith(param);
                else
                    Add(param);
            }
        }

        #endregion
    }
}
