using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;
using Fenmetia.Insight.Interfaces.Excel;
using DataType = Fenmetia.Insight.Interfaces.Excel.DataType;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// I/O functions For working With FormatStrings.
    /// </summary>
    public partial class FormatStringManager
    {
        /// <summary>
        /// Constructor stub For each class.
        /// </summary>
        public FormatStringManager()
            : base()
        {
        }

        /// <summary>
        /// A Case Sensitive replacement.
        /// </summary>
        /// <param name="input">The string that contains the characters To be replaced.</param>
        /// <param name="find">The String To find.</param>
        /// <param name="replace">The string To replace with.</param>
        /// <returns>The string that was passed In With the characters In find replaced With the characters In replace.
        /// </returns>
        public static string CaseSensitiveReplace(string input,
                                           string find,
                                           string replace)
        {
            // Plain ordinal String.Replace. It differs from StringHelper.CaseInsensitiveReplace,
            // which the other branch uses when the provider is not case sensitive.
            return input.Replace(find, replace);
        }

        /// <summary>
        /// The String Value that replaces opening braces { 
        /// </summary>
        public const string OpenBraceReplacement = "<<<";

        /// <summary>
        /// The String value that replaces closing braces }.
        /// </summary>
        public const string CloseBraceReplacement = ">>>";

        /// <summary>
        /// The String value that replaces missing parameters.
        /// </summary>
        public const string MissingValueReplacement = "<MISSING>";

        /// <summary>
        /// The String value that replaces Excel Null, or Empty cells.
        /// </summary>
        public const string ExcelNullReplacement = "#NULL!";

        /// <summary>
        /// Replaces the opening-closing braces With user-defined placeholder strings.
        /// </summary>
        /// <param name="input">The string that contains the braces To be replaced.</param>
        /// <returns>A string With the braces replaced.</returns>
        public static string ReplaceBraces(String input,
                                           String openBraceReplacement,
                                           String closeBraceReplacement)
        {
            // Every brace is replaced, so the call is only reversible if the input does not
            // already contain the replacement strings.
            return input.Replace("{", openBraceReplacement).Replace("}", closeBraceReplacement);
        }

        /// <summary>
        /// Replaces the opening-closing braces With user-defined placeholder strings.
        /// </summary>
        /// <param name="input">The string that contains the braces To be replaced.</param>
        /// <returns>A string With the braces replaced.</returns>
        public static String ReAddBraces(string input,
                                         string openBraceReplacement,
                                         string closeBraceReplacement)
        {
            // This is the inverse of ReplaceBraces. Any "<<<" or ">>>" already in the input also
            // becomes a brace here.
            return input.Replace(openBraceReplacement, "{").Replace(closeBraceReplacement, "}");
        }

        /// <summary>
        /// True when the text starts with a catalogued function name followed directly by "(",
        /// ignoring case. For example, "sum(" matches a function named "SUM".
        /// </summary>
        private static bool IsInsightFormula(string target)
        {
            // The check is a linear scan over the whole function catalogue on every call.
            foreach (var formatName in from function in FunctionManager.Functions
                                       select function.Name + "(")
            {
                if (target.StartsWith(formatName, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Replaces all tokens from parameters with their complex data type objects in a target string or the longest data type value in a string value
        /// </summary>
        /// <param name="target">The String that conatins the property And values To replace.</param>
        /// <param name="parameters">The List of Parameters To Replace.</param>
        /// <returns>The String With all Property values resolved.</returns>
        public static string ReplaceParameterTokens(string target, ParameterCollection parameters, Connection connection)
        {
            // Null, empty and whitespace-only input is returned unchanged, before the connection
            // is touched.
            if (string.IsNullOrWhiteSpace(target))
            {
                return target;
            }
            var formattedString = target;
            // With no field names, parameter indices start at 0. The first parameter becomes {0}.
            var fieldNames = Enumerable.Empty<string>().ToArray();
            formattedString = GetIndexBasedFormatString(target, fieldNames, parameters, connection.DataProvider);
            // A bare "@a,@b" gets no token replaced, because each token needs a closing brace
            // after it. Wrapping the whole input in braces lets the first token match.
            if (formattedString.StartsWith(connection.DataProvider.ParameterPrefix))
            {
                // If the string starts (typical for an array) with the prefix, it may be an array like {@foo, @bar} so escape it and try to format it like we did as a whole
                var curlybraceFormatted = GetIndexBasedFormatString("{" + target + "}", fieldNames, parameters, connection.DataProvider);
                // Index 1 is the first character after the added "{". A digit there means a
                // parameter placeholder was produced. Otherwise the wrapped form is dropped and
                // the unwrapped result is kept.
                if (char.IsDigit(curlybraceFormatted[1]))
                {
                    // the digit test is to prevent the { from getting removed during the curly brace processing of  string.Format(...) which would remove the curly braces from a stirng like "@foo,@bar" once escaped
                    formattedString = curlybraceFormatted;
                }
            }
            // The text is resolved as DataType.String, so date parameters become short-date text
            // rather than serial numbers.
            formattedString = ResolveIndexBasedFormatString(formattedString, fieldNames, parameters, DataType.String);

            return formattedString;
        }

        /// <summary>
        /// Formats a String To replace Inline SQL parameters With String.Format Strings.
        /// </summary>
        /// <remarks>The Format String Is formatted With the Column In question being at index zero ({0}) and
        /// the Parameters following. Parameters that are omitted from the format string appear as empty strings "".
        /// The Max Index of the Format String will always be the Minimum of columns - 1 or params - 1.
        /// </remarks>
        public static string GetIndexBasedFormatString(IDBColumn column, DataTable DataTable, ParameterCollection @params,
                                                       DataProvider dataProvider, string formatString)
        {
            DebugUtilities.Requires<ArgumentNullException>(column != null);
            DebugUtilities.Requires<ArgumentNullException>(DataTable != null);
            DebugUtilities.Requires<ArgumentNullException>(@params != null);
            DebugUtilities.Requires<ArgumentNullException>(dataProvider != null);

            var fieldNames = new List<string>();

            // Field names are taken in column order, so column i becomes placeholder {i}.
            for (var i = 0; i <= DataTable.Columns.Count - 1; i++)
            {
                fieldNames.Add(DataTable.Columns[i].ColumnName);
            }

            try
            {
                formatString = GetIndexBasedFormatString(formatString, fieldNames, @params, dataProvider);
                return formatString;
            }
            catch (Exception ex)
            {
                throw new InsightException(string.Format("Unable to resolve the Data Format String \"{0}\" for column {1}.",
                    column.Formula, column.Name), ex);
            }
        }

        /// <summary>
        /// Formats a String To replace Inline SQL parameters With String.Format Strings.
        /// </summary>
        /// <remarks>The Format String Is formatted With the Column In question being at index zero ({0}) and
        /// the Parameters following. Parameters that are omitted from the format string appear as empty strings "".
        /// The Max Index of the Format String will always be the Minimum of columns - 1 or params - 1.
        /// </remarks>
        public static string GetIndexBasedFormatString(
            string dataFormatString, ICollection<string> fieldNames, ICollection<Parameter> @params, DataProvider dataProvider)
        {
            DebugUtilities.Requires<ArgumentNullException>(fieldNames != null);
            DebugUtilities.Requires<ArgumentNullException>(@params != null);
            DebugUtilities.Requires<ArgumentNullException>(dataProvider != null);
            if (!string.IsNullOrEmpty(dataFormatString))
            {
                // Every "{" is first hidden as "<<<". Only braces that open a known field or
                // parameter token are turned back into placeholders below; all others stay hidden.
                dataFormatString = dataFormatString.Replace("{", OpenBraceReplacement);
                var fieldNamesCount = fieldNames.Count;
                // Each token is matched together with its terminator ":", "," or "}". A name that
                // is a prefix of another name therefore cannot match inside the longer token. For
                // example, "{a}" does not match inside "{ab}".
                for (var i = 0; i <= fieldNamesCount - 1; i++)
                {
                    if (dataProvider.CaseSensitive)
                    {
                        // "{Name:fmt}" becomes "{i:fmt}", so the format specifier stays available
                        // to string.Format.
                        dataFormatString = CaseSensitiveReplace(dataFormatString, OpenBraceReplacement + fieldNames.ElementAtOrDefault(i) + ":",
                                                "{" + i + ":"); // fields w/ format
                        dataFormatString = CaseSensitiveReplace(dataFormatString, OpenBraceReplacement + fieldNames.ElementAtOrDefault(i) + ",",
                                                "{" + i + ","); //  fields w/ alignment
                        dataFormatString = CaseSensitiveReplace(dataFormatString, OpenBraceReplacement + fieldNames.ElementAtOrDefault(i) + "}",
                                                "{" + i + "}"); // fields w/o formatting

                    }
                    else
                    {
                        dataFormatString = StringHelper.CaseInsensitiveReplace(dataFormatString,
                                                                OpenBraceReplacement + fieldNames.ElementAtOrDefault(i) + ":",
                                                                "{" + i + ":");
                        // fields w/ format
                        dataFormatString = StringHelper.CaseInsensitiveReplace(dataFormatString,
                                                                OpenBraceReplacement + fieldNames.ElementAtOrDefault(i) + ",",
                                                                "{" + i + ",");
                        //  fields w/ alignment
                        dataFormatString = StringHelper.CaseInsensitiveReplace(dataFormatString,
                                                                OpenBraceReplacement + fieldNames.ElementAtOrDefault(i) + "}",
                                                                "{" + i + "}");
                        // fields w/o formatting
                    }
                }
                if (@params != null)
                {
                    // Parameters are numbered after all fields. With 3 fields, the second
                    // parameter "{@p}" becomes "{4}".
                    for (int i = 0, _to = @params.Count - 1; i <= _to; i++)
                    {
                        if (dataProvider.CaseSensitive)
                        {
                            dataFormatString = CaseSensitiveReplace(dataFormatString,
                                                    OpenBraceReplacement + dataProvider.ParameterPrefix +
                                                    @params.ElementAtOrDefault(i).Name + ":",
                                                    "{" + (i + fieldNamesCount) + ":"); // params w/ format
                            dataFormatString =
                                CaseSensitiveReplace(dataFormatString,
                                    OpenBraceReplacement + dataProvider.ParameterPrefix + @params.ElementAtOrDefault(i).Name + ",",
                                    "{" + (i + fieldNamesCount) + ","); //  params w/ alignment
                            dataFormatString =
                                CaseSensitiveReplace(dataFormatString,
                                    OpenBraceReplacement + dataProvider.ParameterPrefix + @params.ElementAtOrDefault(i).Name + "}",
                                    "{" + (i + fieldNamesCount) + "}"); // params w/o formatting
                        }
                        else
                        {
                            dataFormatString =
                                StringHelper.CaseInsensitiveReplace(dataFormatString,
                                    (OpenBraceReplacement + dataProvider.ParameterPrefix +
                                    (@params.ElementAtOrDefault(i).Name + ":")), "{" + (i + fieldNamesCount) + ":");
                            // params w/ format
                            dataFormatString =
                                StringHelper.CaseInsensitiveReplace(dataFormatString,
                                    (OpenBraceReplacement + dataProvider.ParameterPrefix + @params.ElementAtOrDefault(i).Name + ","),
                                    "{" + (i + fieldNamesCount) + ",");
                            //  params w/ alignment
                            dataFormatString =
                                StringHelper.CaseInsensitiveReplace(dataFormatString,
                                    (OpenBraceReplacement + dataProvider.ParameterPrefix + @params.ElementAtOrDefault(i).Name + "}"),
                                    "{" + (i + fieldNamesCount) + "}");
                            // params w/o formatting
                        }
                    }
                }
                // This split pairs each "}" with the text before it. A "}" that closes a
                // placeholder (the segment contains "{") is kept. Any other "}" is hidden as ">>>"
                // so it survives the same way as the hidden "{".
                var splits = dataFormatString.Split('}');
                dataFormatString = "";
                for (var i = 0; i <= splits.Count() - 1; i++)
                {
                    // The last segment is followed by no "}", so nothing is appended after it.
                    if (i == splits.Count() - 1)
                    {
                        dataFormatString += splits[i];
                    }
                    else if (splits[i].Contains("{"))
                    {
                        dataFormatString += (splits[i] + "}");
                    }
                    else
                    {
                        dataFormatString += (splits[i] + CloseBraceReplacement);
                    }
                }
                // All hidden braces are turned back into literal braces. The result is not yet
                // safe for string.Format. ResolveIndexBasedFormatString re-escapes braces that are
                // not followed by a digit before it formats.
                dataFormatString = ReAddBraces(dataFormatString, OpenBraceReplacement, CloseBraceReplacement);
            }
            return dataFormatString;
        }

        /// <summary>
        /// Formats a String To replace Inline SQL parameters With String.Format Strings.
        /// </summary>
        /// <remarks>The Format String Is formatted With the Column In question being at index zero ({0}) and
        /// the Parameters following. Parameters that are omitted from the format string appear as empty strings "".
        /// The Max Index of the Format String will always be the Minimum of columns - 1 or params - 1.
        /// </remarks>
        public static string ResolveIndexBasedFormatString(string dataFormatString, DataTable DataTable, int rowIndex,
                              NamedConfigurationNodeCollection<Parameter> @params, DataType dataType)
        {
            DebugUtilities.Requires<ArgumentNullException>(DataTable != null);
            DebugUtilities.Requires<ArgumentNullException>(@params != null);

            var fieldValues = new List<object>();
            // One value per column is read from the given row, in column order, so the indices
            // match those from GetIndexBasedFormatString.
            for (var i = 0; i <= DataTable.Columns.Count - 1; i++)
            {
                fieldValues.Add(DataTable.Rows[rowIndex][i]);
            }

            return ResolveIndexBasedFormatString(dataFormatString, fieldValues, @params, dataType);
        }

        /// <summary>
        /// This builds one element of an Excel array literal, always ending with a comma. Strings
        /// and dates are quoted, null becomes an empty element, and anything else uses ToString.
        /// For example, "x" gives "\"x\"," and 5 gives "5,".
        /// </summary>
        private static string GetArrayItemString(object item)
        {
            string result;

            if (item is string || item is DateTime)
            {
                result = item.ToString().ApplyDoubleQuotes();
            }
            else
            {
                if (item == null)
                {
                    result = string.Empty;
                }
                else
                {
                    result = item.ToString();
                }
            }
            result += ",";
            return result;
        }

        /// <summary>
        /// Formats a String To replace an Array of values With an Insight formatted Excel Array. ie: {1,2,3}.
        /// </summary>
        /// <exception cref="InsightException">A problem occurred While formatting an array formula With an array That is too large.</exception>
        /// <remarks>The Format String Is formatted With the Column In question being at index zero ({0}) and
        /// the Parameters following. Parameters that are omitted from the format string appear as empty strings "".
        /// The Max Index of the Format String will always be the Minimum of columns - 1 or params - 1.
        /// </remarks>
        public static string ResolveIndexBasedFormatString(string dataFormatString, System.Collections.IList fieldValues,
                              NamedConfigurationNodeCollection<Parameter> @params, DataType dataType)
        {
            DebugUtilities.Requires<ArgumentNullException>(fieldValues != null);
            DebugUtilities.Requires<ArgumentNullException>(@params != null);

            if (!string.IsNullOrEmpty(dataFormatString))
            {
                var arl = new ArrayList(fieldValues.Count);
                // A leading "=" marks the text as an Excel formula. Only then are values quoted,
                // nulls turned into #NULL!, dates turned into serial numbers and arrays written as
                // literals.
                var isArrayFormula = dataFormatString[0] == '=';
                for (var i = 0; i <= fieldValues.Count - 1; i++)
                {
                    var item = fieldValues[i];
                    if (isArrayFormula)
                    {
                        // A database null becomes the Excel error value. It is first written
                        // quoted and unquoted again after formatting.
                        if (item == DBNull.Value)
                        {
                            item = ExcelNullReplacement;
                        }
                        else if (item is string)
                        {
                            item = ((string)item).ApplyDoubleQuotes();
                        }
                        else if (item is DateTime)
                        {
                            item = ((DateTime)item).ToExcelDate();
                        }
                        else if (item is object[,])
                        {
                            var objectArrayItem = (object[,])item;
                            var builder = "{";
                            //Min 7 - {};Max 32,767 - excel 2007 +
                            var currentLength = 2;
                            for (var r = objectArrayItem.GetLowerBound(0); r <= objectArrayItem.GetUpperBound(0); r++)
                            {
                                for (var c = objectArrayItem.GetLowerBound(1); c <= objectArrayItem.GetUpperBound(1); c++)
                                {
                                    var arrayItemString = GetArrayItemString(objectArrayItem[r, c]);
                                    currentLength += arrayItemString.Length;
                                    // The break leaves only the inner loop. The check after it
                                    // then throws, so an oversized array fails instead of being
                                    // cut short.
                                    if (currentLength > MaxFormulaLength) break;
                                    builder += arrayItemString;
                                }
                                if (currentLength > MaxFormulaLength) throw new InsightException(ArrayStringTooLongErrorMessage);
                            }
                            // The last comma is dropped. An empty array has no comma, so here the
                            // opening "{" is removed and the result is just "}".
                            builder = builder.Remove(builder.Length - 1) + "}";
                            item = builder;
                        }
                    }
                    arl.Add(item);
                }
                if (@params != null)
                {
                    for (var i = 0; i <= @params.Count - 1; i++)
                    {
                        var param = @params[i];

                        var paramval = param.UserValue.Value;

                        // Do Not try to guess a string data type for a date!
                        if (paramval is DateTime)
                        {
                            // Date parameters are always converted, even outside formulas. Numeric
                            // and date targets get the serial number; all other targets get the
                            // current culture's short date text.
                            switch (dataType)
                            {
                                case DataType.Double:
                                case DataType.Date:
                                case DataType.DateTime:
                                    paramval = ((DateTime)paramval).ToExcelDate();
                                    break;
                                default:
                                    paramval = ((DateTime)paramval).ToShortDateString();
                                    if (isArrayFormula)
                                    {
                                        paramval = ((string)paramval).ApplyDoubleQuotes();
                                    }
                                    break;
                            }
                        }
                        else if (isArrayFormula)
                        {
                            // A database null becomes the missing marker or #NULL!, depending on
                            // the app setting. The missing marker is removed entirely after
                            // formatting.
                            if (paramval == DBNull.Value)
                            {
                                if (AppSettingshelpers.ConvertExcelEmptyToMissing)
                                {
                                    paramval = MissingValueReplacement;
                                }
                                else
                                {
                                    paramval = ExcelNullReplacement;
                                }
                            }
                            else if (@params[i].UserValue.IsMissing)
                            {
                                paramval = MissingValueReplacement;
                            }
                            else if (paramval is object[,])
                            {
                                var objectArrayItem = (object[,])paramval;
                                var builder = "";
                                // An empty two-dimensional array becomes an empty string, not
                                // "{}".
                                if (objectArrayItem.Length > 0)
                                {
                                    builder = "{";
                                    //Min 7 - {};Max 32,767 - excel 2007 +
                                    var currentLength = 2;
                                    for (var r = objectArrayItem.GetLowerBound(0); r <= objectArrayItem.GetUpperBound(0); r++)
                                    {
                                        for (var c = objectArrayItem.GetLowerBound(1);
                                             c <= objectArrayItem.GetUpperBound(1);
                                             c++)
                                        {
                                            var arrayItemString =
                                                GetArrayItemString(objectArrayItem[r, c]);
                                            currentLength += arrayItemString.Length;
                                            if (currentLength > MaxFormulaLength) break;
                                            builder += arrayItemString;
                                        }
                                        if (currentLength > MaxFormulaLength) throw new InsightException(ArrayStringTooLongErrorMessage);
                                    }
                                    builder = builder.Remove(builder.Length - 1) + "}";
                                }
                                paramval = builder;
                            }
                            else if (paramval is ICollection)
                            {
                                var objectArrayItem = (ICollection)paramval;
                                var builder = "";
                                if (objectArrayItem.Count > 0)
                                {
                                    builder = "{";
                                    //Min 7 -  {};Max 32,767 -  excel 2007 +
                                    foreach (var arrItem in objectArrayItem)
                                    {
                                        var arrItemValue = arrItem;
                                        var arrayItemString = GetArrayItemString(arrItemValue);
                                        // Here the limit is checked against the builder length
                                        // before appending, which already includes the "{". The
                                        // comma that will be trimmed is still counted.
                                        if ((builder.Length + arrayItemString.Length) > MaxFormulaLength) throw new InsightException(ArrayStringTooLongErrorMessage);

                                        builder += GetArrayItemString(arrItemValue);
                                    }
                                    builder = builder.Remove(builder.Length - 1) + "}";
                                }
                                paramval = builder;
                            }
                            else if (paramval != null)
                            {
                                // Only string, text, or non-numeric variant values are quoted.
                                // Numbers and booleans are inserted as their ToString text.
                                if (param.DataType == DataType.String || param.DataType == DataType.Text ||
                                    (param.DataType == DataType.Variant && !Information.IsNumeric((object)param.UserValue.Value)))
                                {
                                    //string
                                    var val = paramval.ToString();
                                    // ToString that returns the type's full name means the type
                                    // has no own text form. Such values are rejected rather than
                                    // inserted.
                                    if (val.Equals(paramval.GetType().FullName))
                                    {
                                        throw new InsightException("Cannot Get a String representation Of Object Of type " + paramval.GetType().FullName);
                                    }
                                    else if (IsInsightFormula(val))
                                    {
                                        // The arguments lie between the first "(" and the last
                                        // ")". For example, in "FN(a,b)x", prefix is "FN(" and
                                        // postfix is ")x".
                                        var argStartIndex = val.IndexOf('(') + 1;
                                        var argEndIndex = val.LastIndexOf(')');
                                        string prefix = val.Substring(0, argStartIndex);
                                        string postfix = val.Substring(argEndIndex, (val.Length - argEndIndex));
                                        var paramValues = StringHelper.GetParameterValues(val.Substring(0, argEndIndex + 1), argStartIndex);
                                        val = prefix;
                                        foreach (var item in paramValues.Values)
                                        {
                                            var tempParam = item;
                                            string forceString = null;

                                            // If the parameter is already quoted, assume that it is a string and don't try to resolve it as a parameter
                                            if (!string.IsNullOrWhiteSpace(tempParam))
                                            {
                                                // Quoted arguments are kept as written. Unquoted
                                                // ones are resolved as user values, and if the
                                                // result is a string it is inserted quoted. Other
                                                // results keep the original argument text.
                                                if (!(tempParam.StartsWith("\"") && tempParam.EndsWith("\"")))
                                                {
                                                    forceString = ExcelProviders.Application.ResolveUserValue(tempParam, DataType.Variant) as string;
                                                }
                                            }
                                            if (forceString == null)
                                            {
                                                val += tempParam;
                                            }
                                            else
                                            {
                                                val += forceString.ApplyDoubleQuotes();
                                            }
                                            val += ",";
                                        }
                                        // The trailing comma is dropped. With no arguments this
                                        // removes the last character of the prefix, which is "(".
                                        val = val.Substring(0, val.Length - 1) + postfix;
                                    }
                                    else
                                    {
                                        val = val.ApplyDoubleQuotes();
                                    }
                                    paramval = val;
                                }
                            }
                        }
                        arl.Add(paramval);
                    }
                }
                var result = dataFormatString;
                var i1 = 0;
                var psb = new StringBuilder(dataFormatString.Length);
                var escaped = false;
                // This re-escapes braces for string.Format. A "{" that is not followed by a digit
                // is hidden as "<<<", and the next "}" after it is hidden as ">>>". Only one level
                // is tracked, so nested literal braces are not all hidden.
                foreach ( char c in result ) {
                    if (c == '{') {
                        if (result.Length <= i1 + 1 || ! char.IsNumber(result[i1 + 1]))
                        {
                            psb.Append(OpenBraceReplacement);
                            escaped = true;
                        }
                        else
                        {
                            psb.Append(c);
                        }
                    }
                    else if (c == '}') {
                        if( escaped ) {
                            psb.Append(CloseBraceReplacement);
                            escaped = false;
                        }
                        else {
                            psb.Append(c);
                        }
                    }
                    else {
                        psb.Append(c);
                    }
                    i1 += 1;
                }

                // The format items index into arl, which holds field values first and then
                // parameters. An index past the end makes string.Format throw a FormatException.
                dataFormatString = string.Format(psb.ToString(), arl.ToArray());
                // The order matters. Braces are restored, and the quoted missing marker is removed
                // together with its quotes before the bare marker. A quoted "#NULL!" is unquoted
                // so Excel sees the error value, not text.
                dataFormatString = dataFormatString.Replace(OpenBraceReplacement, "{").Replace(CloseBraceReplacement, "}").Replace(MissingValueReplacement.ApplyDoubleQuotes(), "").Replace(MissingValueReplacement, "").Replace(ExcelNullReplacement.ApplyDoubleQuotes(), ExcelNullReplacement);
            }
            return dataFormatString;
        }

        private static string ReplaceParameterTokens(INamedConfigurationNode target, string inputString, IEnumerable<Parameter> parameters, string prefix,
            int maxIterations, bool isUserFriendly, Parameter param)
        {
            string result = inputString;

            // recursively resolve the value for this parameter
            if (!param.HasResolvedUserValue)
            {
                // A parameter that the target itself refers to would recurse without end, so it is
                // rejected immediately.
                if ((object)param == target)
                {
                    throw new InsightException("Unable To resolve the parameter value For " + target.Name + " As it references itself.");
                }
                else if (maxIterations > 0)
                {
                    param.EvalValue(parameters, prefix, maxIterations - 1);
                }
                else
                {
                    throw new ArgumentException("Maximum number Of iterations exceeded.", "maxIterations");
                }
            }
            string safeTargetForm;
            if ((object)param.UserValue.Value == null)
            {
                safeTargetForm = string.Empty;
            }
            else if (param.UserValue.Value is ICollection)
            {
                // Nulls and duplicates are dropped. Two or more remaining values give an array
                // literal sized to fit the formula length left after the input string. One value
                // gives that value; none gives an empty string.
                var distinctArrayStrings = ((ICollection)(object)param.UserValue.Value).Cast<object>().Where(o => o != null).Distinct();
                if (distinctArrayStrings.HasAtLeast(2))
                {
                    safeTargetForm = "{" + distinctArrayStrings.ToCSVString(true, MaxFormulaLength - inputString.Length) + "}";
                }
                else
                {
                    safeTargetForm = Convert.ToString(distinctArrayStrings.FirstOrDefault());
                }
            }
            // If we have a date use the short date style only
            else if (new[] { DataType.DateTime, DataType.Date }.Contains(param.DataType) && param.UserValue.Value is DateTime)
            {
                // The current culture decides the date text. DateTime parameters also get a
                // 24-hour time.
                string datePattern = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern;
                if (param.DataType == DataType.DateTime)
                {
                    datePattern += " HH:mm:ss";
                }
                safeTargetForm = ((DateTime)(object)param.UserValue.Value).ToString(datePattern);
            }
            else
            {
                safeTargetForm = param.UserValue.Value.ToString();
            }
            // Quoting and date conversion apply only to formulas, and not when the value is
            // already an array literal.
            if (inputString.StartsWith("=", StringComparison.Ordinal) && !UserValuesManager.IsArrayString(safeTargetForm))
            {
                // Boolean values whose text is not numeric are quoted as strings.
                if (param.DataType == DataType.String || param.DataType == DataType.Text || (param.DataType == DataType.Boolean && !Information.IsNumeric((object)param.UserValue.Value)))
                {
                    safeTargetForm = safeTargetForm.ApplyDoubleQuotes();
                }
                else if (!isUserFriendly)
                {
                    switch (param.DataType)
                    {
                        case DataType.DateTime:
                        case DataType.Date:
                            if (param.UserValue.Value is DateTime)
                            {
                                int dateTimeAsDouble = ((DateTime)(object)param.UserValue.Value).ToExcelDate();
                                safeTargetForm = dateTimeAsDouble.ToString();
                            }

                            break;
                    }
                }
            }

            // Both "{prefix+name}" and a bare "prefix+name" are matched; the word boundary stops
            // "@a" from matching inside "@ab". The prefix and name are used as pattern text, so
            // any regex metacharacters in them act as pattern syntax.
            var r = "{" + prefix + param.Name + "}|" + prefix + param.Name + @"\b";
            result = Regex.Replace(result, r, safeTargetForm);
            return result;
        }

        /// <summary>
        /// Replaces all tokens from parameters with their complex data type objects in a target string or the longest data type value in a string value
        /// </summary>
        /// <param name="target">The String that conatins the property And values To replace.</param>
        /// <param name="parameters">The List of Parameters To Replace.</param>
        /// <returns>The String With all Property values resolved.</returns>
        public static string ReplaceParameterTokens(INamedConfigurationNode target, string inputString,
                                                    IEnumerable<Parameter> parameters, string prefix,
                                                    int maxIterations, bool isUserFriendly)
        {
            DebugUtilities.Requires<ArgumentNullException>(inputString != null);
            DebugUtilities.Requires<ArgumentNullException>(parameters != null);

            var returnValue = inputString;

            // Longest names go first, so "@ab" is replaced before "@a" could consume its start.
            foreach (var param in from p in parameters
                                  orderby p.Name.Length descending
                                  select p)
            {
                if (returnValue.Contains(prefix + param.Name))
                {
                    returnValue = ReplaceParameterTokens(target, returnValue, parameters, prefix, maxIterations, isUserFriendly, param);
                    // A result that is empty, or only quotes, from a null value makes the whole
                    // result null and ends the loop.
                    if (string.IsNullOrEmpty(returnValue.Trim('"')) && (object)param.UserValue.Value == null)
                    {
                        returnValue = null;
                        break;
                    }

                    // Once no prefix is left in the text, the remaining parameters cannot match
                    // and are skipped.
                    if (!returnValue.Contains(prefix))
                    {
                        break;
                    }

                }
            }

            return returnValue;
        }

        /// <summary>
        /// The Maximum number of allowed formula Characters.
        /// </summary>
        public static readonly int MaxFormulaLength = 32767;

        private static readonly string ArrayStringTooLongErrorMessage = "Array String too Long";
    }
}
