// Runtime queries of Fenmetia.Insight.Configuration and the class that runs them (QueryExecuter):
// missing in the first commit, written from their callers here and in the parts using this library.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Xml.Serialization;
    using Fenmetia.Insight.Interfaces.Excel;

    /// <summary>The SQL text of a query (element text).</summary>
    public class QueryTextInfo
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor; it creates the object first and
        /// then fills Text from the element text.
        /// </summary>
        public QueryTextInfo() { }

        public QueryTextInfo(string text)
        {
            Text = text;
        }

        [XmlText]
        public string Text { get; set; }

        public override string ToString()
        {
            return Text;
        }
    }

    /// <summary>Runtime form of a query: its text, parameters and snippets.</summary>
    public class Query : NamedConfigurationNode, IQuery
    {
        private ParameterCollection _parameters;

        public Query()
        {
            // QueryText starts as an empty holder rather than null, so SQL reads its Text (null
            // until set) instead of stopping at a null QueryText.
            QueryText = new QueryTextInfo();
        }

        public Query(string queryText) : this()
        {
            QueryText = new QueryTextInfo(queryText);
        }

        public Query(QueryInfo info) : this(info, false)
        {
        }

        /// <summary>
        /// QueryText gets a new holder, but the array and object members (Snippets, Queries,
        /// UsedTables, QueryData, Examples) are assigned by reference, so the copy shares them with
        /// info.
        /// </summary>
        public Query(IQuery info, bool copyName)
            : base(info.Name)
        {
            // The base constructor has already set Name from info, so a copy that must stay
            // unnamed clears it here.
            if (!copyName) Name = null;
            Extension = info.Extension;
            QueryText = new QueryTextInfo(info.QueryText == null ? null : info.QueryText.Text);
            AllowQueryEditing = info.AllowQueryEditing;
            ClientFilter = info.ClientFilter;
            Snippets = info.Snippets;
            Queries = info.Queries;
            UsedTables = info.UsedTables;
            QueryData = info.QueryData;
            Examples = info.Examples;
            Remarks = info.Remarks;
            // A null Parameters on info gives a collection built from null rather than a missing
            // collection.
            _parameters = new ParameterCollection(this, info.Parameters == null ? null : info.Parameters.Cast<IParameter>());
        }

        public QueryTextInfo QueryText { get; set; }

        public string SQL
        {
            get { return QueryText == null ? null : QueryText.Text; }
        }

        public string AllowQueryEditing { get; set; }

        public string ClientFilter { get; set; }

        public SnippetInfo[] Snippets { get; set; }

        public QueryInfo[] Queries { get; set; }

        public DBTableInfo[] UsedTables { get; set; }

        public QueryDataInfo QueryData { get; set; }

        /// <summary>Whether QueryData goes into the result of the query.</summary>
        public bool PersistQueryData
        {
            // True only when QueryData has at least one row; null QueryData, null DataRows or an
            // empty array all give false.
            get { return QueryData != null && QueryData.DataRows != null && QueryData.DataRows.Length > 0; }
        }

        public ParameterCollection Parameters
        {
            // Created on first read, so this getter never returns null even when no parameters
            // were copied in.
            get { return _parameters ?? (_parameters = new ParameterCollection(this)); }
            set { _parameters = value; }
        }

        public bool IsQueryEditPossible
        {
            get
            {
                bool allowed;
                // Editing is refused only when AllowQueryEditing parses as false: "False" gives
                // false, while null, "", "true" or "no" (which fails to parse) give true.
                return !(bool.TryParse(AllowQueryEditing, out allowed) && !allowed);
            }
        }

        /// <summary>
        /// The query text with its snippets put in: each {Snippet} token (or prefix+Name) takes the
        /// text the snippet gives for the parameters.
        /// </summary>
        public string ResolvedQueryText(string parameterPrefix, ParameterCollection parameters)
        {
            // Snippets are put in before any parameter resolution; QueryExecuter.CreateCommand
            // calls this first and then resolves parameter tokens in the result.
            var text = SQL ?? string.Empty;
            if (Snippets == null) return text;
            var provider = Parent == null ? null : GetParent<Connection>();
            foreach (var snippet in Snippets)
            {
                string snippetText = string.Empty;
                try
                {
                    // The SnippetProvider carries only the prefix, so a snippet text can build
                    // parameter tokens that match the ones resolved afterwards.
                    var snippetTextInfo = Snippet_GetSnippetText.GetSnippetText(snippet, new SnippetProvider(parameterPrefix), parameters);
                    snippetText = snippetTextInfo == null ? string.Empty : snippetTextInfo.Text ?? string.Empty;
                }
                catch (Exception)
                {
                    // A snippet that throws is replaced by nothing rather than stopping the query,
                    // so its {Name} token simply disappears.
                    snippetText = string.Empty;
                }
                // string.Replace is case-sensitive and replaces every occurrence of the token; a
                // token whose case differs from the snippet's Name stays in the text.
                text = text.Replace("{" + snippet.Name + "}", snippetText);
            }
            return text;
        }

        public new Query Clone()
        {
            // MemberwiseClone copies fields shallowly; the text holder and the parameter
            // collection are then replaced so that edits to the clone do not reach this query,
            // while the arrays stay shared.
            var clone = (Query)MemberwiseClone();
            clone.QueryText = new QueryTextInfo(SQL);
            clone._parameters = _parameters == null ? null : (ParameterCollection)((ICloneable)_parameters).Clone();
            return clone;
        }

        /// <summary>
        /// Routes the base class's untyped clone through Clone so the text and parameters are
        /// copied there too.
        /// </summary>
        protected override object CloneAsObj()
        {
            return Clone();
        }

        ParameterInfo[] IQuery.Parameters
        {
            get { return null; }
        }

        /// <summary>A data provider that tells only the parameter prefix (for snippet texts).</summary>
        private sealed class SnippetProvider : DataProviderInfo
        {
            public SnippetProvider(string prefix)
            {
                ParameterPrefix = prefix;
            }
        }
    }

    /// <summary>
    /// Runs a query on a connection: resolves its parameters into the SQL text, opens the
    /// connection and reads the result.
    /// </summary>
    public class QueryExecuter
    {
        /// <summary>
        /// One counter for every QueryExecuter in the process and on all threads, changed only
        /// through Interlocked.
        /// </summary>
        private static int _currentQueryCount;

        public Query Query { get; set; }

        public Connection Connection { get; set; }

        public QueryPriority Priority { get; set; }

        public CancellationToken CancellationToken { get; set; }

        /// <summary>The number of queries running now.</summary>
        public static int CurrentQueryCount
        {
            get { return _currentQueryCount; }
        }

        public static bool QueriesExecuting
        {
            get { return _currentQueryCount > 0; }
        }

        /// <summary>
        /// The query text with every parameter token (prefix + name) replaced by the parameter's
        /// query value, as literal SQL.
        /// </summary>
        public static string ResolveQueryText(IDataProvider dataProvider, string queryText, ParameterCollection parameters)
        {
            return ResolveQueryText(dataProvider, queryText, parameters, null);
        }

        public static string ResolveQueryText(IDataProvider dataProvider, string queryText, ParameterCollection parameters, ICollection<Parameter> resolvedParameters)
        {
            // Null or empty text and a null collection return the input unchanged, so a call with
            // no parameters is a no-op.
            if (string.IsNullOrEmpty(queryText) || parameters == null) return queryText;
            var prefix = Prefix(dataProvider);
            var result = queryText;
            // Parameters go from the longest name to the shortest; the lookahead in TokenPattern
            // also keeps @Id from matching the start of @IdList.
            foreach (var parameter in parameters.OrderByDescending(p => p.Name.Length))
            {
                var pattern = TokenPattern(prefix, parameter.Name);
                // Only parameters whose token occurs are converted, and only they are added to
                // resolvedParameters.
                if (!Regex.IsMatch(result, pattern, RegexOptions.IgnoreCase)) continue;
                var literal = ToSqlLiteral(parameter.QueryValue, dataProvider);
                // Regex.Replace reads $ in the replacement as a group reference, so a value such
                // as 'a$1' needs each $ doubled to come out literally.
                result = Regex.Replace(result, pattern, literal.Replace("$", "$$"), RegexOptions.IgnoreCase);
                if (resolvedParameters != null) resolvedParameters.Add(parameter);
            }
            return result;
        }

        private static string Prefix(IDataProvider dataProvider)
        {
            return dataProvider == null || string.IsNullOrEmpty(dataProvider.ParameterPrefix) ? "@" : dataProvider.ParameterPrefix;
        }

        private static string TokenPattern(string prefix, string name)
        {
            // Regex.Escape makes a prefix such as ? or : literal; the lookahead requires that no
            // letter, digit or underscore follows, so @Id matches in "@Id)" but not in "@Id2".
            return Regex.Escape(prefix + name) + @"(?![\w])";
        }

        /// <summary>The query text with the parameters as NULL, so it parses as plain SQL.</summary>
        public static string GetValidSQL(IDataProvider dataProvider, string queryText, ParameterCollection parameters)
        {
            if (string.IsNullOrEmpty(queryText) || parameters == null) return queryText;
            var prefix = dataProvider == null || string.IsNullOrEmpty(dataProvider.ParameterPrefix) ? "@" : dataProvider.ParameterPrefix;
            var result = queryText;
            foreach (var parameter in parameters.OrderByDescending(p => p.Name.Length))
            {
                // Every token becomes NULL whether it occurs or not, case-insensitively: "WHERE a
                // = @P" gives "WHERE a = NULL".
                result = Regex.Replace(result, Regex.Escape(prefix + parameter.Name) + @"\b", "NULL", RegexOptions.IgnoreCase);
            }
            return result;
        }

        /// <summary>A client-side filter expression with its parameters resolved.</summary>
        public static string ReplaceClientFilterParameters(IDataProvider dataProvider, string clientFilter, ParameterCollection parameters)
        {
            // Filter tokens get literal values, the same as in query text.
            return ResolveQueryText(dataProvider, clientFilter, parameters);
        }

        /// <summary>A value as SQL text: strings in the provider's text qualifier (default ').</summary>
        private static string ToSqlLiteral(object value, IDataProvider dataProvider)
        {
            // Order matters: string comes before IEnumerable because a string enumerates chars,
            // and DateTime comes before IFormattable so it takes the fixed format.
            if (value == null || value is DBNull) return "NULL";
            if (value is string)
            {
                var qualifier = dataProvider == null || string.IsNullOrEmpty(dataProvider.ParameterTextQualifier) ? "'" : dataProvider.ParameterTextQualifier;
                // Qualifiers inside the value are doubled: O'Brien becomes 'O''Brien' with the
                // default qualifier.
                return qualifier + ((string)value).Replace(qualifier, qualifier + qualifier) + qualifier;
            }
            // Always in single quotes, whatever the text qualifier, and without fractional
            // seconds, e.g. '2001-02-03 04:05:06'.
            if (value is DateTime) return "'" + ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'";
            if (value is bool) return ((bool)value) ? "1" : "0";
            // Invariant culture keeps 1.5 as "1.5" on machines whose culture writes "1,5".
            if (value is IFormattable) return ((IFormattable)value).ToString(null, System.Globalization.CultureInfo.InvariantCulture);
            if (value is System.Collections.IEnumerable)
                return string.Join(",", ((System.Collections.IEnumerable)value).Cast<object>().Select(v => ToSqlLiteral(v, dataProvider)));
            return value.ToString();
        }

        private DbCommand CreateCommand(ParameterCollection parameters, int commandTimeout)
        {
            if (Connection == null) throw new InvalidOperationException("No connection set.");
            if (Query == null) throw new InvalidOperationException("No query set.");
            // The command is bound to a new DbConnection from Connection; the callers below own it
            // and dispose or close it.
            var dbConnection = Connection.GetDBConnection();
            var command = dbConnection.CreateCommand();
            var provider = Connection.DataProvider;
            var text = Query.ResolvedQueryText(provider.ParameterPrefix, parameters);
            // With no parameters, ResolveQueryText returns the text unchanged, so the command runs
            // the snippet-resolved SQL as it is.
            if (provider.PassParametersAs == PassParametersAs.Literal || DataProvider.LiteralParameterOverride || parameters == null)
            {
                command.CommandText = ResolveQueryText(provider, text, parameters);
            }
            else
            {
                // The values go to the database as command parameters; only lists of values
                // (several values for one parameter) are written into the text.
                var prefix = Prefix(provider);
                foreach (var parameter in parameters.OrderByDescending(p => p.Name.Length))
                {
                    var pattern = TokenPattern(prefix, parameter.Name);
                    if (!Regex.IsMatch(text, pattern, RegexOptions.IgnoreCase)) continue;
                    var value = parameter.QueryValue;
                    // One command parameter holds one value, so lists go into the text as
                    // literals; strings and byte[] are enumerable too but are passed as single
                    // parameters.
                    if (value is System.Collections.IEnumerable && !(value is string) && !(value is byte[]))
                    {
                        text = Regex.Replace(text, pattern, ToSqlLiteral(value, provider).Replace("$", "$$"), RegexOptions.IgnoreCase);
                        continue;
                    }
                    var dbParameter = command.CreateParameter();
                    dbParameter.ParameterName = prefix + parameter.Name;
                    // Each parameter is added once, however often its token appears; a null value
                    // is sent as DBNull.Value.
                    dbParameter.Value = value ?? DBNull.Value;
                    command.Parameters.Add(dbParameter);
                }
                command.CommandText = text;
            }
            // A positive argument wins, else the connection's positive timeout; otherwise the
            // provider's default stays. GetDataReader passes -1, so it always falls back.
            if (commandTimeout > 0) command.CommandTimeout = commandTimeout;
            else if (Connection.CommandTimeout > 0) command.CommandTimeout = Connection.CommandTimeout;
            return command;
        }

        /// <summary>Runs the query; the reader closes the connection when behavior says so.</summary>
        public IDataReader GetDataReader(ParameterCollection parameters, CommandBehavior behavior)
        {
            var command = CreateCommand(parameters, -1);
            // The counter covers opening and starting execution only, not the time the caller
            // spends reading the returned reader.
            Interlocked.Increment(ref _currentQueryCount);
            try
            {
                Connection.Open(command.Connection);
                return command.ExecuteReader(behavior);
            }
            catch
            {
                // On failure no reader exists to close the connection, so it is disposed here; on
                // success the connection stays open until the reader closes it, which happens only
                // when behavior includes CloseConnection.
                command.Connection.Dispose();
                throw;
            }
            finally
            {
                Interlocked.Decrement(ref _currentQueryCount);
            }
        }

        /// <summary>Runs the query and reads at most maxRecords rows (all when 0 or less).</summary>
        public System.Data.DataTable GetDataTable(ParameterCollection parameters, int maxRecords, bool caseSensitive, int commandTimeout)
        {
            var command = CreateCommand(parameters, commandTimeout);
            Interlocked.Increment(ref _currentQueryCount);
            try
            {
                // Disposing the connection here also covers a cancellation or an exception while
                // rows are read.
                using (command.Connection)
                {
                    Connection.Open(command.Connection);
                    // Cancelling the token while the command runs calls command.Cancel; the
                    // registration is dropped when reading ends.
                    using (CancellationToken.Register(command.Cancel))
                    using (var reader = command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        var table = new System.Data.DataTable { CaseSensitive = caseSensitive };
                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            var name = reader.GetName(i);
                            var unique = name;
                            // Duplicate result names get numbers, since DataTable columns must be
                            // unique: Id, Id becomes Id, Id2, and Id3 if Id2 is already taken.
                            for (int n = 2; table.Columns.Contains(unique); n++) unique = name + n;
                            table.Columns.Add(unique, reader.GetFieldType(i));
                        }
                        // One buffer serves every row; Rows.Add copies the values into a new row,
                        // so reusing the array is sound.
                        var values = new object[reader.FieldCount];
                        // The limit is checked before Read, so with maxRecords 100 no 101st row is
                        // fetched.
                        while ((maxRecords <= 0 || table.Rows.Count < maxRecords) && reader.Read())
                        {
                            // Cancellation between rows throws OperationCanceledException; the
                            // finally still lowers the counter and the usings close the reader and
                            // connection.
                            CancellationToken.ThrowIfCancellationRequested();
                            reader.GetValues(values);
                            table.Rows.Add(values);
                        }
                        return table;
                    }
                }
            }
            finally
            {
                Interlocked.Decrement(ref _currentQueryCount);
            }
        }

        /// <summary>Adds the rows the query keeps with its definition (QueryData) to a result.</summary>
        public void AddAdditionalQueryData(System.Data.DataTable table, IEnumerable<SelectItem> selectItems)
        {
            // Nothing is added unless the query keeps at least one stored row.
            if (table == null || Query == null || !Query.PersistQueryData) return;
            foreach (var row in Query.QueryData.DataRows)
            {
                var newRow = table.NewRow();
                if (row.DataItems != null)
                {
                    foreach (var item in row.DataItems)
                    {
                        // Stored items whose name matches no result column are skipped, and
                        // columns without an item keep their defaults; the stored rows follow the
                        // query's own rows.
                        if (item.Name != null && table.Columns.Contains(item.Name))
                            newRow[item.Name] = (object)item.Value ?? DBNull.Value;
                    }
                }
                table.Rows.Add(newRow);
            }
        }
    }
}
