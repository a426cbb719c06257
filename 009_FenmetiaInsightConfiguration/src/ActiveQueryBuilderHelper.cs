/*
 * Keeps one shared Active Query Builder instance per connection number, loads its metadata from
 * the connection's model (real tables, virtual tables with SQL expressions, fields and foreign
 * keys built from relationships), and uses it to rewrite SQL text. The public string-in,
 * string-out methods lock the _queryBuilders dictionary, get a cleared builder from
 * GetQueryBuilder, and load the last parseable select of the script with
 * SetSQLToLastValidSelectStatement. Any leading lines that could not be parsed come back as a
 * prefix and are put back in front of the rewritten SQL. The rewrites qualify names, format the
 * SQL, widen WHERE conditions for prefetch queries, and set select, sort and filter columns,
 * adding joins along each item's table path. A failed builder setup is stored in _loadErrors and
 * then rethrown, or turned into a null builder, without another attempt; ODBC column schemas are
 * cached per key until ClearODBCCache.
 */
#pragma warning disable 1591

using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using System.Data;
using System.Data.Odbc;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.ServiceModel;
using ActiveDatabaseSoftware.ActiveQueryBuilder;
using ActiveDatabaseSoftware.ActiveQueryBuilder.QueryTransformer;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

using System.Collections.Concurrent;
using DataType = Fenmetia.Insight.Interfaces.Excel.DataType;

namespace Fenmetia.Insight.Configuration
{
	public abstract partial class ActiveQueryBuilderHelper
	{
		/// <summary>
		/// Placeholder that ReplaceCurlyBrackets puts in place of "{" before SQL reaches the
		/// parser, and that ReAddCurlyBrackets turns back into "{". The three placeholders must
		/// differ from each other and from normal SQL text, or the round trip would change the
		/// query.
		/// </summary>
		private const string openCurlyBracketReplacement = "_openCurlyBracket_";

		private const string closeCurlyBracketReplacement = "_closeCurlyBracket_";

		/// <summary>
		/// Placeholder for the provider's parameter prefix, so a parameter name survives parsing as
		/// a plain identifier. GetPrefetchQuery applies the same substitution to prefetch item
		/// names, so its map keys match the parsed expressions.
		/// </summary>
		private const string parameterPrefixReplacement = "_parameterPrefix_";

		/// <summary>
		/// Separator for table paths; it matches the literal ";" that GetTablePath puts between the
		/// names of joined tables.
		/// </summary>
		public const char tableSeparator = ';';

		/// <summary>
		/// One builder per connection number, added only after SetupQueryBuilder succeeds. The
		/// dictionary is also the lock object for the public SQL-rewriting methods, because a
		/// builder holds only one SQL text at a time and calls must not interleave on it.
		/// </summary>
		private static readonly Dictionary<int, QueryBuilder> _queryBuilders = new Dictionary<int, QueryBuilder>();

		/// <summary>
		/// Setup failures by connection number. Once a number is recorded, GetQueryBuilder does not
		/// try to build for it again: it either rethrows the stored exception or returns null.
		/// </summary>
		private static readonly ExceptionDictionary<int> _loadErrors = new ExceptionDictionary<int>();

		private static bool _buildingQueryBuilder = false;

		private static object slock = new object();

		/// <summary>
		/// Result of OdbcConnection.GetSchema("Columns"), keyed by schema cache key (the connection
		/// number unless a caller passes another key). LoadMetadaFieldsFromODBC fills each key once
		/// and ClearODBCCache drops keys. A ConcurrentDictionary is used because this cache is read
		/// without the _queryBuilders lock.
		/// </summary>
		private static readonly ConcurrentDictionary<int, DataTable> connectionSchemaCache = new ConcurrentDictionary<int, DataTable>();

		/// <summary>
		/// For each builder object, maps an input SQL string to a pair: the text loaded into the
		/// builder and the prefix of leading lines. SetSQLToLastValidSelectStatement uses it to
		/// skip the line-by-line parse when the same script is seen again.
		/// </summary>
		private static readonly Dictionary<QueryBuilder, IDictionary<string, Tuple<string, string>>> lastValidSelectStatementCache = new Dictionary<QueryBuilder, IDictionary<string, Tuple<string, string>>>();

		/// <summary>
		/// Exposes the live dictionary, not a copy, so code that locks on it shares the lock used
		/// by the methods here.
		/// </summary>
		public static IDictionary<int, QueryBuilder> QueryBuilders => _queryBuilders;

		public static bool BuildingQueryBuilder => _buildingQueryBuilder;

		/// <summary>
		/// Creates the builder if it is missing, without throwing: a setup failure is recorded in
		/// _loadErrors. GetQueryBuilder clears a builder it already holds, so calling this for a
		/// connection that has one also resets that builder's current query.
		/// </summary>
		public static void EnsureQueryBuilder(Connection connection)
		{
			lock (_queryBuilders)
			{
				GetQueryBuilder(connection, false);
			}
		}

		/// <summary>
		/// Throwing variant. It takes no lock itself, so callers such as FullyQualifySql, TidySQL,
		/// SetFields and GetPrefetchQuery wrap it in lock(_queryBuilders).
		/// </summary>
		public static QueryBuilder GetQueryBuilder(Connection connection)
		{
			return GetQueryBuilder(connection, true);
		}

		/// <summary>
		/// Steps in order: null check, known failure, cached builder, else a new builder from the
		/// connection. If connection.GetQueryBuilder returns null, null is returned and nothing is
		/// cached, so the next call asks the connection again.
		/// </summary>
		private static QueryBuilder GetQueryBuilder(Connection connection, bool throwExceptions)
		{
			if (connection == null)
			{
				throw new ArgumentNullException("connection");
			}
			QueryBuilder result;
			if (_loadErrors.ContainsKey(connection.ConnectionNo))
			{
				if (!throwExceptions)
				{
					result = null;
					return result;
				}
				// With throwExceptions true, the failure stored for this connection is raised
				// through ThrowForItem instead of building again.
				_loadErrors.ThrowForItem(connection.ConnectionNo);
			}
			QueryBuilder queryBuilder = null;
			if (_queryBuilders.TryGetValue(connection.ConnectionNo, out queryBuilder))
			{
				// A reused builder is cleared before it is handed out, so the caller starts from
				// an empty query and not from the previous caller's SQL.
				queryBuilder.Clear();
			}
			else
			{
				queryBuilder = connection.GetQueryBuilder();
				if (queryBuilder != null)
				{
					try
					{
						SetupQueryBuilder(queryBuilder, connection);
						// The builder is cached only after setup completes, so a half-configured
						// builder is never stored for the connection.
						_queryBuilders.Add(connection.ConnectionNo, queryBuilder);
					}
					catch (Exception ex)
					{
						// SetProjectError records the exception in the Visual Basic error state;
						// the non-throwing path clears it again after storing the failure.
						ProjectData.SetProjectError(ex);
						if (throwExceptions)
						{
							throw;
						}
						// In non-throwing mode the failure is remembered for this connection and
						// the new builder is dropped, so the caller gets null.
						_loadErrors.Add(connection.ConnectionNo, ex);
						queryBuilder = null;
						ProjectData.ClearProjectError();
					}
				}
			}
			result = queryBuilder;
			return result;
		}

		public static void SetupQueryBuilder(QueryBuilder queryBuilder, int connectionNo)
		{
			Connection connection = ConnectionManager.GetConnection(connectionNo);
			SetupQueryBuilder(queryBuilder, connection);
		}

		/// <summary>
		/// The metadata and syntax providers are set before items are added, because
		/// AddMetadataItems checks MetadataProvider to choose the load type. The model's wait
		/// handle is waited on before loading and signalled again in finally, so an exception while
		/// adding items does not leave later waiters blocked.
		/// </summary>
		internal static void SetupQueryBuilder(QueryBuilder queryBuilder, Connection connection)
		{
			queryBuilder.MetadataProvider = ActiveQueryBuilderHelper.GetMetadataProvider(connection.GetDBConnection(), connection.DataProvider);
			queryBuilder.SyntaxProvider = connection.DataProvider.GetSyntaxProvider();
			DBModel dBModel = connection.DataProvider.GetDBModel();
			if (dBModel != null)
			{
				try
				{
					dBModel.QueryBuilderWaitHandle.WaitOne();
					ActiveQueryBuilderHelper.AddMetadataItems(queryBuilder, dBModel, connection);
					ActiveQueryBuilderHelper.AddMetadataRelationships(queryBuilder.MetadataContainer, dBModel, connection);
				}
				finally
				{
					dBModel.QueryBuilderWaitHandle.Set();
				}
			}
		}

		/// <summary>
		/// Returns null when no provider assembly is configured; the builder then has no metadata
		/// provider, and AddMetadataItems uses the connection's load mode instead.
		/// </summary>
		private static BaseMetadataProvider GetMetadataProvider(IDbConnection connection, DataProvider dataprovider)
		{
			BaseMetadataProvider result;
			if (string.IsNullOrWhiteSpace(dataprovider.MetaDataProviderAssembly))
			{
				result = null;
			}
			else
			{
				try
				{
					// Loads the assembly by partial name, looks up the configured type and creates
					// it with its parameterless constructor. Any exception in the lookup, the
					// creation, the cast or the connection assignment becomes an InsightException
					// that names the type.
					BaseMetadataProvider baseMetadataProvider = (BaseMetadataProvider)Activator.CreateInstance(Assembly.LoadWithPartialName(dataprovider.MetaDataProviderAssembly).GetType(dataprovider.MetaDataProviderType));
					baseMetadataProvider.Connection = connection;
					result = baseMetadataProvider;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					throw new InsightException(string.Concat(
						"The provider '", 
						dataprovider.MetaDataProviderType, 
						"' could not be loaded."), 
						ex);
				}
			}
			return result;
		}

		internal static string ReplaceCurlyBrackets(string input, string parameterPrefix) => input
			.Replace("{", ActiveQueryBuilderHelper.openCurlyBracketReplacement)
			.Replace("}", ActiveQueryBuilderHelper.closeCurlyBracketReplacement)
			.Replace(parameterPrefix, ActiveQueryBuilderHelper.parameterPrefixReplacement);

		/// <summary>
		/// Reverses ReplaceCurlyBrackets. Any placeholder text in the input, including text that
		/// was not produced by ReplaceCurlyBrackets, also turns into a bracket or the prefix.
		/// </summary>
		internal static string ReAddCurlyBrackets(string input, string parameterPrefix) => input
			.Replace(ActiveQueryBuilderHelper.openCurlyBracketReplacement, "{")
			.Replace(ActiveQueryBuilderHelper.closeCurlyBracketReplacement, "}")
			.Replace(ActiveQueryBuilderHelper.parameterPrefixReplacement, parameterPrefix);

		/// <summary>
		/// Treats each list item as a CASE branch. It returns true at the first branch whose result
		/// is an aggregate, or is a function with a list parameter that contains one at any depth.
		/// Results of any other kind are passed over.
		/// </summary>
		internal static bool ExpressionHasGrouping(SQLExpressionItemWithList expression)
		{
			using (var enumerator = expression.Items.GetEnumerator())
			{
				while (enumerator.MoveNext()) {
					var item = (SQLCaseFunctionItem)enumerator.Current;
					if (item.Result is SQLExpressionFunction) {
						SQLExpressionFunction function = (SQLExpressionFunction)item.Result;
						for (int i = 0; i < function.Params.Count; i++) {
							// Only function parameters that are themselves lists are searched. A
							// parameter that is directly an aggregate is not checked on this path.
							if (function.Params[i] is SQLExpressionItemWithList && ExpressionHasGrouping((SQLExpressionItemWithList)function.Params[i])) {
								return true;
							}
						}
					} else if (item.Result is SQLExpressionAggregate) {
						return true;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// Whether a column of a select groups or aggregates: it is grouped, has an aggregate, or
		/// its expression is (or holds, in a CASE branch) an aggregate.
		/// </summary>
		internal static bool QueryColumnListItemHasGrouping(QueryColumnListItem item)
		{
			// The cheap property checks come first; the recursive CASE search runs only when all
			// of them are false.
			return item.Grouping
				|| !string.IsNullOrEmpty(item.AggregateString)
				|| item.Expression is SQLExpressionAggregate
				|| (item.Expression is SQLExpressionItemWithList && ExpressionHasGrouping((SQLExpressionItemWithList)item.Expression));
		}

		/// <summary>
		/// A null or blank field name is returned unchanged. Otherwise the item's Name is the
		/// qualifier to strip.
		/// </summary>
		internal static string DeQualifyFieldName(string fieldName, MetadataItem MetadataItem, bool caseSensitive)
		{
			if (MetadataItem == null) {
				throw new ArgumentNullException("MetadataItem");
			}
			string result;
			if (string.IsNullOrWhiteSpace(fieldName)) {
				result = fieldName;
			} else {
				result = ActiveQueryBuilderHelper.DeQualifyFieldName(fieldName, MetadataItem.Name, caseSensitive);
			}
			return result;
		}

		/// <summary>
		/// Strips only a leading "name." prefix. "Orders.Id" with data source "Orders" gives "Id",
		/// while "dbo.Orders.Id" stays unchanged because it does not start with "Orders.".
		/// </summary>
		internal static string DeQualifyFieldName(string fieldName, string dataSourceName, bool caseSensitive)
		{
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			string result;
			if (fieldName.StartsWith(dataSourceName + ".", ordinalComparison)) {
				// The start skips the name and its dot, and the length is whatever remains.
				result = fieldName.Substring(dataSourceName.Length + 1, fieldName.Length - dataSourceName.Length - 1);
			} else {
				result = fieldName;
			}
			return result;
		}

		/// <summary>
		/// Turns a WHERE column into a broader condition so a prefetch loads values near the
		/// parameter's value. In Similar mode the condition depends on the data type; in any other
		/// mode ConditionType is reset to the enum's default value. In both modes the column is
		/// then selected and, if asked, grouped.
		/// </summary>
		private static void ConvertQueryColumnListItemToPrefetchItem(QueryColumnListItem QueryColumnListItem, Parameter prefetchParam, bool group)
		{
			if (prefetchParam.PrefetchMode == PrefetchMode.Similar)
			{
				string condition = string.Empty;
				switch (prefetchParam.DataType)
				{
				case DataType.Number:
				case DataType.Text:
					// Number and Text share this branch, and the runtime type of the value chooses
					// the condition. For a string, only the first character is kept: "Smith" gives
					// "LIKE 'S%'", and an empty string gives "LIKE '%'".
					if (prefetchParam.QueryValue is string)
					{
						condition = string.Concat(
							"LIKE '", 
							Strings.Left(Conversions.ToString(prefetchParam.QueryValue), 1), 
							"%'");
					}
					else if (prefetchParam.QueryValue is DateTime)
					{
						// A date value gives a window of 183 days on each side of its date part.
						// Both ends are written in the sortable "s" pattern (yyyy-MM-ddTHH:mm:ss).
						condition = string.Concat(new string[]
						{
							"BETWEEN '", 
							Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(-183.0).ToString("s"), 
							"' AND '", 
							Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(183.0).ToString("s"), 
							"'"
						});
					}
					else if (Versioned.IsNumeric(RuntimeHelpers.GetObjectValue(prefetchParam.QueryValue)))
					{
						// Gives an order-of-magnitude range around a number. For 250, Log10 is
						// about 2.40, whose floor is 2, giving 100, and its ceiling is 3, giving
						// 1000: "BETWEEN 100 AND 1000". A value of zero or below has no
						// logarithm, so the condition is left as it was.
						if (Conversions.ToDouble(prefetchParam.QueryValue) > 0.0)
						condition = string.Concat(
							"BETWEEN ", 
							Conversions.ToString(Math.Pow(10.0, (double)checked((int)Math.Floor(Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue)))))), 
							" AND ", 
							Conversions.ToString(Math.Pow(10.0, Math.Ceiling(Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue))))));
					}
					break;
                    // TextContains always uses the first character, whatever the value type;
                    // Conversions.ToString converts non-strings first.
                    case DataType.TextContains:
					condition = string.Concat(
						"LIKE '", 
						Strings.Left(Conversions.ToString(prefetchParam.QueryValue), 1), 
						"%'");
					break;
				case DataType.Currency:
					if (Conversions.ToDouble(prefetchParam.QueryValue) > 0.0)
					condition = string.Concat(
						"BETWEEN ", 
						Conversions.ToString(Math.Pow(10.0, (double)checked((int)Math.Floor(Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue)))))), 
						" AND ", 
						Conversions.ToString(Math.Pow(10.0, Math.Ceiling(Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue))))));
					break;
				case DataType.Date:
				case DataType.DateTime:
					// Date and DateTime always use the 183-day window. Conversions.ToDate throws
					// if the value cannot be converted.
					condition = string.Concat(new string[]
					{
						"BETWEEN '", 
						Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(-183.0).ToString("s"), 
						"' AND '", 
						Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(183.0).ToString("s"), 
						"'"
					});
					break;
				}
				// An empty condition (an unhandled type, a value of zero or below, or an
				// unrecognised value) leaves the item's existing first condition in place.
				if (!string.IsNullOrWhiteSpace(condition))
				{
					// Only the first condition slot is replaced; any further condition strings
					// keep their text.
					QueryColumnListItem.ConditionStrings[0] = condition;
				}
			}
			else
			{
				QueryColumnListItem.ConditionType = default(ConditionType);
			}
			// The column is selected so the prefetch returns its values. It is grouped when any
			// column in the select groups, which keeps the query valid alongside those aggregates.
			QueryColumnListItem.Select = true;
			if (group)
			{
				QueryColumnListItem.Grouping = true;
			}
		}

		/// <summary>
		/// Returns the item's own sort text if it has one. Otherwise it returns the sort of the
		/// first ORDER BY item whose column expression AreNodesEqual matches, or an empty string
		/// when there is no match or no column list.
		/// </summary>
		public static string GetSortOrder(QueryColumnListItem QueryColumnListItem, bool caseSensitive)
		{
			if (QueryColumnListItem == null)
			{
				throw new ArgumentNullException("QueryColumnListItem");
			}
			string result;
			if (!string.IsNullOrWhiteSpace(QueryColumnListItem.SortTypeString))
			{
				result = QueryColumnListItem.SortTypeString;
			}
			else
			{
				if (QueryColumnListItem.QueryColumnList != null)
				{
					using (var enumerator = QueryColumnListItem.QueryColumnList.OrderByItems.GetEnumerator())
					{
						while (enumerator.MoveNext()) {
							QueryColumnListItem orderByItem = enumerator.Current;
							if (ActiveQueryBuilderHelper.AreNodesEqual(QueryColumnListItem.ExpressionColumnAST, orderByItem.ExpressionColumnAST, caseSensitive)) {
								return orderByItem.SortTypeString;
							}
						}
					}
				}
				result = string.Empty;
			}
			return result;
		}

		/// <summary>
		/// Returns the first column that refers to the field, belongs to the given data source (or
		/// to none), fits the requested role, and has a blank alias or the requested alias. It
		/// returns null if no column qualifies. An unknown type throws NotSupportedException, but
		/// only once some column has matched the field.
		/// </summary>
		private static QueryColumnListItem GetQueryColumnListItem(MetadataField field, DataSource dataSource, UnionSubQuery usQuery, QueryColumnListItemType type, bool caseSensitive, string alias)
		{
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			QueryColumnListItem queryColumnListItem = null;
			int lastIndex = checked(usQuery.QueryColumnList.Count - 1);
			for (int i = 0; i <= lastIndex; i = checked(i + 1))
			{
				QueryColumnListItem queryColumnListItem2 = usQuery.QueryColumnList[i];
				// Four tests, any of which is enough: equal expression trees, equal expression
				// text, text equal to the field's name, or a bound field with the same name. All
				// text tests use the given case rule.
				if ((ActiveQueryBuilderHelper.AreNodesEqual(queryColumnListItem2.Expression, field.ExpressionAST, caseSensitive) && queryColumnListItem2.Expression != null) || (!string.IsNullOrWhiteSpace(field.Expression) && queryColumnListItem2.ExpressionString.Equals(field.Expression, ordinalComparison)) || queryColumnListItem2.ExpressionString.Equals(field.Name, ordinalComparison) || (queryColumnListItem2.ExpressionField != null && queryColumnListItem2.ExpressionField.Name.Equals(field.Name, ordinalComparison)))
				{
					if (queryColumnListItem2.ExpressionDatasource == dataSource || queryColumnListItem2.ExpressionDatasource == null)
					{
						if (type == QueryColumnListItemType.NotSpecified)
						{
							queryColumnListItem = queryColumnListItem2;
						}
						else if (type == QueryColumnListItemType.Select)
						{
							if (queryColumnListItem2.Select)
							{
								queryColumnListItem = queryColumnListItem2;
							}
						}
						else if (type == QueryColumnListItemType.Sort)
						{
							if (queryColumnListItem2.SortType != ItemSortType.NotSorted)
							{
								queryColumnListItem = queryColumnListItem2;
							}
						}
						else if (type == QueryColumnListItemType.Where)
						{
							if (queryColumnListItem2.ConditionType == ConditionType.Where)
							{
								queryColumnListItem = queryColumnListItem2;
							}
						}
						else if (type == QueryColumnListItemType.GroupBy)
						{
							if (queryColumnListItem2.Grouping)
							{
								queryColumnListItem = queryColumnListItem2;
							}
						}
						else
						{
							if (type != QueryColumnListItemType.Having)
							{
								throw new NotSupportedException();
							}
							if (queryColumnListItem2.ConditionType == ConditionType.Having)
							{
								queryColumnListItem = queryColumnListItem2;
							}
						}
					}
				}
				if (queryColumnListItem != null)
				{
					// A found column with a different alias is dropped and the scan goes on. For
					// example, an existing alias "Total" does not satisfy a request for "Sum", but
					// a blank alias satisfies any request.
					if (string.IsNullOrWhiteSpace(queryColumnListItem.AliasString) || queryColumnListItem.AliasString.Equals(alias, ordinalComparison))
					{
						break;
					}
					queryColumnListItem = null;
				}
			}
			return queryColumnListItem;
		}

		/// <summary>
		/// Select sets the select flag and the aggregate; an empty aggregate clears it. Sort
		/// accepts text starting with "A" or "D" in either case, and other text leaves the sort
		/// unchanged. Where builds the condition from the filter operation, the parameter prefix
		/// and the alias. Any other type throws NotSupportedException.
		/// </summary>
		private static void SetQueryColumnListItemProperties(QueryBuilderContext qbContext, QueryColumnListItem QueryColumnListItem, string alias, QueryColumnListItemType type, string sort, string FilterType, string aggregate)
		{
			QueryColumnListItem queryColumnListItem = QueryColumnListItem;
			if (!string.IsNullOrWhiteSpace(alias))
			{
				// A blank alias keeps whatever alias the column already has.
				queryColumnListItem.AliasString = alias;
			}
			if (type == QueryColumnListItemType.Select)
			{
				queryColumnListItem.Select = true;
				queryColumnListItem.AggregateString = aggregate;
			}
			else if (type == QueryColumnListItemType.Sort)
			{
				if (!string.IsNullOrWhiteSpace(sort))
				{
					if (sort.StartsWith("A", StringComparison.OrdinalIgnoreCase))
					{
						queryColumnListItem.SortType = ItemSortType.Asc;
					}
					else if (sort.StartsWith("D", StringComparison.OrdinalIgnoreCase))
					{
						queryColumnListItem.SortType = ItemSortType.Desc;
					}
				}
			}
			else if (type == QueryColumnListItemType.Where)
			{
				queryColumnListItem.ConditionType = ConditionType.Where;
				// Non-word characters are stripped from the alias to form the parameter name:
				// operation "= ", prefix "@" and alias "Order Date" give "= @OrderDate". The alias
				// must not be null here, because Regex.Replace throws on null input.
				queryColumnListItem.ConditionStrings[0] = FilterType + qbContext.Connection.DataProvider.ParameterPrefix + Regex.Replace(alias, "\\W", "");
			}
			else
			{
				throw new NotSupportedException();
			}
			queryColumnListItem = null;
		}

		/// <summary>
		/// Blanks every condition string of WHERE columns but leaves them typed as WHERE.
		/// BeginUpdate and EndUpdate in try/finally group the edits, and the update is ended even
		/// on failure.
		/// </summary>
		internal static void ClearWhere(QueryBuilder queryBuilder, UnionSubQuery unionSubQuery)
		{
			QueryColumnList queryColumnList = unionSubQuery.QueryColumnList;
			queryBuilder.BeginUpdate();
			try
			{
				int lastIndex = checked(queryColumnList.Count - 1);
				for (int i = 0; i <= lastIndex; i = checked(i + 1))
				{
					QueryColumnListItem queryColumnListItem = queryColumnList[i];
					if (queryColumnListItem.ConditionType == ConditionType.Where)
					{
						int lastConditionIndex = checked(queryColumnListItem.ConditionCount - 1);
						for (int j = 0; j <= lastConditionIndex; j = checked(j + 1))
						{
							queryColumnListItem.ConditionStrings[j] = "";
						}
					}
				}
			}
			finally
			{
				queryBuilder.EndUpdate();
			}
		}

		/// <summary>
		/// Deselects every selected column. With ignoreNonModelFields, only columns that
		/// CriteriaItemManager resolves to both a model item and a model field are deselected, so
		/// computed columns stay in the select.
		/// </summary>
		internal static void ClearSelect(QueryBuilder queryBuilder, UnionSubQuery unionSubQuery, bool ignoreNonModelFields)
		{
			QueryColumnList queryColumnList = unionSubQuery.QueryColumnList;
			queryBuilder.BeginUpdate();
			try
			{
				int lastIndex = checked(queryColumnList.Count - 1);
				for (int i = 0; i <= lastIndex; i = checked(i + 1))
				{
					QueryColumnListItem queryColumnListItem = queryColumnList[i];
					if (queryColumnListItem.Select)
					{
						CriteriaItemManager criteriaItemManager = new CriteriaItemManager(queryColumnListItem, false);
						if (!ignoreNonModelFields || (criteriaItemManager.MetadataItem != null && criteriaItemManager.MetadataField != null))
						{
							queryColumnListItem.Select = false;
						}
					}
				}
			}
			finally
			{
				queryBuilder.EndUpdate();
			}
		}

		/// <summary>
		/// The related tables are read from the object's own foreign keys, so they are collected
		/// before those keys are cleared. The referenced tables' keys are cleared first, then the
		/// object's.
		/// </summary>
		private static void ClearRelationships(MetadataContainer MetadataContainer, MetadataObject MetadataObject, bool caseSensitive)
		{
			using (IEnumerator<SQLTable> enumerator = ActiveQueryBuilderHelper.GetRelatedTables(MetadataObject, caseSensitive).GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SQLTable current = enumerator.Current;
					current.MetadataTable.Items.ForeignKeys.Clear();
				}
			}
			MetadataObject.Items.ForeignKeys.Clear();
		}

		/// <summary>
		/// Same filtering rule as ClearSelect, applied to sort order: matching columns become
		/// NotSorted.
		/// </summary>
		internal static void ClearOrderBy(QueryBuilder queryBuilder, UnionSubQuery unionSubQuery, bool ignoreNonModelFields)
		{
			QueryColumnList queryColumnList = unionSubQuery.QueryColumnList;
			queryBuilder.BeginUpdate();
			try
			{
				int lastIndex = checked(queryColumnList.Count - 1);
				for (int i = 0; i <= lastIndex; i = checked(i + 1))
				{
					QueryColumnListItem queryColumnListItem = queryColumnList[i];
					if (queryColumnListItem.SortType != ItemSortType.NotSorted)
					{
						CriteriaItemManager criteriaItemManager = new CriteriaItemManager(queryColumnListItem, false);
						if (!ignoreNonModelFields || (criteriaItemManager.MetadataItem != null && criteriaItemManager.MetadataField != null))
						{
							queryColumnListItem.SortType = ItemSortType.NotSorted;
						}
					}
				}
			}
			finally
			{
				queryBuilder.EndUpdate();
			}
		}

		/// <summary>
		/// Qualifies only the ORDER BY items of the sub-query against its own FROM clause, inside
		/// one builder update.
		/// </summary>
		private static void FullyQualifyOrderByClause(QueryBuilder queryBuilder, UnionSubQuery unionSubQuery)
		{
			queryBuilder.BeginUpdate();
			try
			{
				ActiveQueryBuilderHelper.FullyQualifyQueryColumnList(unionSubQuery.QueryColumnList.OrderByItems, unionSubQuery.FromClause, queryBuilder.MetadataContainer);
			}
			finally
			{
				queryBuilder.EndUpdate();
			}
		}

		/// <summary>
		/// Runs under the shared lock. throwIfNotSet is true, so when no part of the script parses
		/// into a select, the last parse error is raised. The result is the prefix followed by the
		/// qualified SQL.
		/// </summary>
		public static string FullyQualifySql(string sql, Connection con)
		{
			string result;
			lock (_queryBuilders)
			{
				QueryBuilder queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(con);
				string prefix = ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, sql, true);
				ActiveQueryBuilderHelper.FullyQualifySql(queryBuilder, con);
				result = prefix + queryBuilder.SQL;
			}
			return result;
		}

		/// <summary>
		/// Appends identifier parts until there are three. A one-part object gets the schema and
		/// then the database name, and a two-part object gets only the database name. Objects with
		/// three or more parts are left unchanged.
		/// </summary>
		private static void FullyQualifyDatabaseObject(SQLDatabaseObject databaseObject, MetadataItem MetadataItem, BaseSQLContext sqlContext)
		{
			if (MetadataItem == null)
			{
				throw new ArgumentNullException("MetadataItem");
			}
			if (databaseObject.Items.Count == 1)
			{
				databaseObject.Items.Add(new AstTokenIdentifier(sqlContext, MetadataItem.SchemaName()));
			}
			if (databaseObject.Items.Count == 2)
			{
				databaseObject.Items.Add(new AstTokenIdentifier(sqlContext, MetadataItem.DataBaseName()));
			}
		}

		/// <summary>
		/// Works only on the first select: the FROM clause is qualified first, then its column
		/// list.
		/// </summary>
		internal static void FullyQualifySql(QueryBuilder qb, Connection con)
		{
			ActiveQueryBuilderHelper.FullyQualifyFromClause(qb, con.DataProvider.CaseSensitive);
			ActiveQueryBuilderHelper.FullyQualifyQueryColumnList(qb.Query.FirstSelect().QueryColumnList.Items, qb.Query.FirstSelect().FromClause, qb.MetadataContainer);
		}

		/// <summary>
		/// Only data sources not yet bound to a metadata object are qualified. They are looked up
		/// by their written name across all tables, and names that are not found are left as
		/// written.
		/// </summary>
		private static void FullyQualifyFromClause(QueryBuilder qb, bool caseSensitive)
		{
			using (List<DataSourceBase>.Enumerator enumerator = qb.Query.FirstSelect().FromClause.Items.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					DataSourceBase current = enumerator.Current;
					if (current is DataSourceObject)
					{
						DataSourceObject dataSourceObject = (DataSourceObject)current;
						if (dataSourceObject.MetadataObject == null)
						{
							MetadataObject metadataObjectFromName = ActiveQueryBuilderHelper.GetMetadataObjectFromName(qb.MetadataContainer, dataSourceObject.DatabaseObject.QualifiedName, caseSensitive);
							if (metadataObjectFromName != null)
							{
								ActiveQueryBuilderHelper.FullyQualifyDatabaseObject(dataSourceObject.DatabaseObject, metadataObjectFromName, qb.SQLContext);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// For each column, the data sources are tried in FROM-clause order. The first one with a
		/// field whose name equals the column's whole expression text rewrites the text as
		/// "qualifier.field", using the alias or else the object's qualified name. Text that is
		/// already qualified, such as "o.Id", equals no field name and so stays as it is.
		/// </summary>
		internal static void FullyQualifyQueryColumnList(IEnumerable<QueryColumnListItem> QueryColumnListItems, DataSourceGroup dataSourceGroup, MetadataContainer metadataContainer)
		{
			using (IEnumerator<QueryColumnListItem> enumerator = QueryColumnListItems.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					QueryColumnListItem current = enumerator.Current;
					string expressionString = current.ExpressionString;
					int lastIndex = checked(dataSourceGroup.Count - 1);
					for (int i = 0; i <= lastIndex; i = checked(i + 1))
					{
						bool qualified = false;
						DataSourceBase dataSourceBase = dataSourceGroup[i];
						if (dataSourceBase is DataSource)
						{
							DataSource dataSource = (DataSource)dataSourceBase;
							if (dataSource.MetadataObject != null)
							{
								using (IEnumerator<MetadataField> fieldEnumerator = dataSource.MetadataObject.Items.Fields.GetEnumerator())
								{
									while (!qualified && fieldEnumerator.MoveNext())
									{
										MetadataField field = fieldEnumerator.Current;
										// CompareString with false is a binary comparison, so a
										// difference in case does not match, even for a
										// case-insensitive provider.
										if (Operators.CompareString(field.Name, expressionString, false) == 0)
										{
											if (dataSourceBase is DataSourceGroup)
											{
												ActiveQueryBuilderHelper.FullyQualifyQueryColumnList(QueryColumnListItems, (DataSourceGroup)dataSourceBase, metadataContainer);
												qualified = true;
											}
											else if (dataSourceBase is DataSourceQuery)
											{
												current.ExpressionString = ((DataSourceQuery)dataSourceBase).Alias + "." + field.Name;
												qualified = true;
											}
											else if (dataSourceBase is DataSourceObject)
											{
												string qualifier = ((DataSourceObject)dataSourceBase).Alias;
												if (string.IsNullOrEmpty(qualifier))
												{
													qualifier = ((DataSourceObject)dataSourceBase).DatabaseObject.QualifiedName;
												}
												current.ExpressionString = qualifier + "." + field.Name;
												qualified = true;
											}
										}
									}
								}
							}
						}
						// Scanning stops at the first qualifying source, so when several tables
						// have the same field name, the earliest one in the FROM clause wins.
						if (qualified)
						{
							break;
						}
						// Fallback for objects without a usable binding: the metadata is looked up
						// by name, with case ignored, and the column is qualified the same way.
						if (dataSourceBase is DataSourceObject)
						{
							MetadataItem metadataObjectFromDataSourceObject = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSourceObject((DataSourceObject)dataSourceBase, metadataContainer, false);
							if (metadataObjectFromDataSourceObject != null)
							{
								using (IEnumerator<MetadataField> fieldEnumerator = metadataObjectFromDataSourceObject.Items.Fields.GetEnumerator())
								{
									while (!qualified && fieldEnumerator.MoveNext())
									{
										MetadataField field = fieldEnumerator.Current;
										if (Operators.CompareString(field.Name, expressionString, false) == 0)
										{
											string qualifier = ((DataSourceObject)dataSourceBase).Alias;
											if (string.IsNullOrEmpty(qualifier))
											{
												qualifier = ((DataSourceObject)dataSourceBase).DatabaseObject.QualifiedName;
											}
											current.ExpressionString = qualifier + "." + field.Name;
											qualified = true;
										}
									}
								}
								if (qualified)
								{
									break;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// FullyQualifySql strips and then restores any prefix, so the second
		/// SetSQLToLastValidSelectStatement splits the same prefix off again before formatting. The
		/// nested lock in FullyQualifySql does not deadlock, because C# locks can be re-entered on
		/// the same thread.
		/// </summary>
		public static string TidySQL(string sql, Connection connection, bool expandVirtualFieldsAndTables)
		{
			string result;
			lock (_queryBuilders)
			{
				QueryBuilder queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(connection);
				string qualifiedSql = ActiveQueryBuilderHelper.FullyQualifySql(sql, connection);
				string prefix = ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, qualifiedSql);
				result = prefix + ActiveQueryBuilderHelper.TidySQL(queryBuilder, expandVirtualFieldsAndTables);
			}
			return result;
		}

		/// <summary>
		/// Formatting settings: lowercase keywords, shortened INNER and OUTER keywords in joins,
		/// four-space indents, and a new line after clause keywords. Alternative names are used
		/// only when virtual objects are not expanded. The offline replacement below changes qb.SQL
		/// before plainTextSQLBuilder.SQL is read.
		/// </summary>
		public static string TidySQL(QueryBuilder qb, bool expandVirtualTablesAndFields)
		{
			string result;
			using (PlainTextSQLBuilder plainTextSQLBuilder = new PlainTextSQLBuilder())
			{
				plainTextSQLBuilder.ExpandVirtualObjects = expandVirtualTablesAndFields;
				plainTextSQLBuilder.KeywordFormat = KeywordFormat.LowerCase;
				plainTextSQLBuilder.OuterKeywordInLinks = SkipKeywordMode.Reduce;
				plainTextSQLBuilder.InnerKeywordInLinks = SkipKeywordMode.Reduce;
				plainTextSQLBuilder.UseAltNames = !expandVirtualTablesAndFields;
				plainTextSQLBuilder.MainQueryFormat.IndentGlobal = 4;
				plainTextSQLBuilder.MainQueryFormat.IndentInPart = 4;
				plainTextSQLBuilder.MainQueryFormat.NewLineAfterPartKeywords = true;
				plainTextSQLBuilder.DynamicRightMargin = true;
				plainTextSQLBuilder.QueryBuilder = qb;
				// Only in offline mode, each virtual table whose expression is not already in the
				// SQL has its name, as a whole word, replaced by the expression. The following
				// space or closing parenthesis is left in place.
				if (expandVirtualTablesAndFields && qb.OfflineMode)
				{
					using (IEnumerator<MetadataObject> enumerator = qb.MetadataContainer.Items.Objects.Where(mdo => !string.IsNullOrWhiteSpace(mdo.Expression)).GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							MetadataObject current = enumerator.Current;
							if (!qb.SQL.Contains(current.Expression))
							{
								// For a virtual table V1 with an expression, "from V1 where"
								// becomes "from (expression) where". "V12" is not touched, because
								// V1 must be followed by whitespace, ")" or the end of the text.
								qb.SQL = Regex.Replace(qb.SQL, "\\b" + current.Name + "(?=[\\s)]|$)", current.Expression);
							}
						}
					}
				}
				result = plainTextSQLBuilder.SQL;
			}
			return result;
		}

		/// <summary>
		/// Structural comparison. Two nulls are equal and one null is not; the runtime types must
		/// be exactly the same; Equals is tried first; then each node kind has its own rule. A node
		/// kind not listed is equal only when Equals says so.
		/// </summary>
		public static bool AreNodesEqual(AstNode node1, AstNode node2, bool caseSensitive)
		{
			bool result;
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			if (node1 == null) {
				if (node2 == null) {
					result = true;
					return result;
				}
				result = false;
				return result;
			} else if (node2 == null) {
				result = false;
				return result;
			} else if (!node1.GetType().Equals(node2.GetType())) {
				result = false;
				return result;
			} else if (node1.Equals(node2)) {
				result = true;
				return result;
			} else if (node1 is SQLExpressionOperatorBinary) {
				result = (ActiveQueryBuilderHelper.AreNodesEqual(((SQLExpressionOperatorBinary)node1).LExpression, ((SQLExpressionOperatorBinary)node2).LExpression, caseSensitive) && ActiveQueryBuilderHelper.AreNodesEqual(((SQLExpressionOperatorBinary)node1).OperatorObj, ((SQLExpressionOperatorBinary)node2).OperatorObj, caseSensitive) && ActiveQueryBuilderHelper.AreNodesEqual(((SQLExpressionOperatorBinary)node1).RExpression, ((SQLExpressionOperatorBinary)node2).RExpression, caseSensitive));
				return result;
			} else if (node1 is SQLExpressionColumn) {
				// Names are equal if either one ends with the other, so "Orders.Id" equals
				// "dbo.Orders.Id". The test is on plain text, so "Id" also equals "OrderId".
				result = (((SQLExpressionColumn)node1).Column.QualifiedName.Equals(((SQLExpressionColumn)node2).Column.QualifiedName, ordinalComparison) || ((SQLExpressionColumn)node1).Column.QualifiedName.EndsWith(((SQLExpressionColumn)node2).Column.QualifiedName, ordinalComparison) || ((SQLExpressionColumn)node2).Column.QualifiedName.EndsWith(((SQLExpressionColumn)node1).Column.QualifiedName, ordinalComparison));
				return result;
			} else if (node1 is SQLQualifiedName) {
				result = (((SQLQualifiedName)node1).QualifiedName.Equals(((SQLQualifiedName)node2).QualifiedName, ordinalComparison) || ((SQLQualifiedName)node1).QualifiedName.EndsWith(((SQLQualifiedName)node2).QualifiedName, ordinalComparison) || ((SQLQualifiedName)node2).QualifiedName.EndsWith(((SQLQualifiedName)node1).QualifiedName, ordinalComparison));
				return result;
			} else if (node1 is SQLOperator) {
				result = ((SQLOperator)node1).OperatorName.Equals(((SQLOperator)node2).OperatorName, ordinalComparison);
				return result;
			} else if (node1 is SQLExpressionConstant) {
				SQLExpressionConstant sQLExpressionConstant = (SQLExpressionConstant)node1;
				SQLExpressionConstant sQLExpressionConstant2 = (SQLExpressionConstant)node2;
				bool constantsMatch = sQLExpressionConstant.Items.Count == sQLExpressionConstant2.Items.Count;
				if (constantsMatch) {
					int lastIndex = checked(sQLExpressionConstant.Items.Count - 1);
					for (int i = 0; i <= lastIndex; i = checked(i + 1)) {
						if (!ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionConstant.Items[i], sQLExpressionConstant2.Items[i], caseSensitive)) {
							constantsMatch = false;
							break;
						}
					}
				}
				result = constantsMatch;
				return result;
			} else if (node1 is AstToken) {
				// Leaf tokens are compared as text under the given case rule.
				result = ((AstToken)node1).Token.Equals(((AstToken)node2).Token, ordinalComparison);
				return result;
			} else if (node1 is SQLExpressionFunction) {
				SQLExpressionFunction sQLExpressionFunction = (SQLExpressionFunction)node1;
				SQLExpressionFunction sQLExpressionFunction2 = (SQLExpressionFunction)node2;
				// If the first function has no parameter list, the two are equal only when the
				// second has none either.
				if (sQLExpressionFunction.Params == null) {
					result = (sQLExpressionFunction2.Params == null);
					return result;
				}
				bool functionsMatch = sQLExpressionFunction.Params.Count == sQLExpressionFunction2.Params.Count;
				if (functionsMatch) {
					// Function names are always compared with case ignored, whatever caseSensitive
					// says; parameters still follow caseSensitive.
					functionsMatch = sQLExpressionFunction.Name.QualifiedName.Equals(sQLExpressionFunction2.Name.QualifiedName, StringHelper.GetOrdinalComparison(false));
				}
				if (functionsMatch) {
					int lastIndex = checked(sQLExpressionFunction.Params.Count - 1);
					for (int j = 0; j <= lastIndex; j = checked(j + 1)) {
						if (!ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionFunction.Params[j], sQLExpressionFunction2.Params[j], caseSensitive)) {
							functionsMatch = false;
							break;
						}
					}
				}
				result = functionsMatch;
				return result;
			} else if (node1 is SQLExpressionTypeCast) {
				result = (ActiveQueryBuilderHelper.AreNodesEqual(((SQLExpressionTypeCast)node1).LExpression, ((SQLExpressionTypeCast)node2).LExpression, caseSensitive) && ActiveQueryBuilderHelper.AreNodesEqual(((SQLExpressionTypeCast)node1).CastToType, ((SQLExpressionTypeCast)node2).CastToType, caseSensitive));
				return result;
			} else if (node1 is SQLExpressionItemWithList) {
				IList<AstNode> items = ((SQLExpressionItemWithList)node1).Items;
				IList<AstNode> items2 = ((SQLExpressionItemWithList)node2).Items;
				if (items.Count != items2.Count) {
					result = false;
					return result;
				}
				int lastIndex = checked(items.Count - 1);
				for (int k = 0; k <= lastIndex; k = checked(k + 1)) {
					if (!ActiveQueryBuilderHelper.AreNodesEqual(items[k], items2[k], caseSensitive)) {
						result = false;
						return result;
					}
				}
				result = true;
				return result;
			} else {
				if (node1 is SQLCaseFunctionItem)
				{
					result = (ActiveQueryBuilderHelper.AreNodesEqual(((SQLCaseFunctionItem)node1).Test, ((SQLCaseFunctionItem)node2).Test, caseSensitive) && ActiveQueryBuilderHelper.AreNodesEqual(((SQLCaseFunctionItem)node1).Result, ((SQLCaseFunctionItem)node2).Result, caseSensitive));
					return result;
				}
				if (node1 is SQLExpressionAggregate) {
					SQLExpressionAggregate sQLExpressionAggregate = (SQLExpressionAggregate)node1;
					SQLExpressionAggregate sQLExpressionAggregate2 = (SQLExpressionAggregate)node2;
					// Aggregates must have equal names, the same number of parameters, and equal
					// parameters position by position.
					bool aggregatesMatch = ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionAggregate.Name, sQLExpressionAggregate2.Name, caseSensitive);
					int count = sQLExpressionAggregate.Params.Items.Count;
					if (aggregatesMatch) {
						aggregatesMatch = (count == sQLExpressionAggregate2.Params.Items.Count);
					}
					if (aggregatesMatch) {
						int lastIndex = checked(sQLExpressionAggregate.Params.Items.Count - 1);
						for (int l = 0; l <= lastIndex; l = checked(l + 1)) {
							if (!ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionAggregate.Params.Items[l], sQLExpressionAggregate2.Params.Items[l], caseSensitive)) {
								result = false;
								return result;
							}
						}
						result = true;
						return result;
					}
					result = false;
					return result;
				}
				if (node1 is SQLExpressionBetween) {
					SQLExpressionBetween sQLExpressionBetween = (SQLExpressionBetween)node1;
					SQLExpressionBetween sQLExpressionBetween2 = (SQLExpressionBetween)node2;
					result = (ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionBetween.LExpression, sQLExpressionBetween2.LExpression, caseSensitive) && ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionBetween.Max, sQLExpressionBetween2.Max, caseSensitive) && ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionBetween.Min, sQLExpressionBetween2.Min, caseSensitive));
					return result;
				}
				if (node1 is SQLExpressionInSet) {
					SQLExpressionInSet sQLExpressionInSet = (SQLExpressionInSet)node1;
					SQLExpressionInSet sQLExpressionInSet2 = (SQLExpressionInSet)node2;
					bool operandsMatch = ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionInSet.LExpression, sQLExpressionInSet2.LExpression, caseSensitive);
					if (operandsMatch && sQLExpressionInSet.SetItems.Count == sQLExpressionInSet2.SetItems.Count) {
						int lastIndex = checked(sQLExpressionInSet.SetItems.Count - 1);
						// Set items are walked by the first set's count, once both sets are known
						// to hold the same number of items.
						for (int m = 0; m <= lastIndex; m = checked(m + 1)) {
							if (!ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionInSet.SetItems[m], sQLExpressionInSet2.SetItems[m], caseSensitive)) {
								result = false;
								return result;
							}
						}
						result = true;
						return result;
					}
					result = false;
					return result;
				}
				if (node1 is SQLExpressionLikeTemplate) {
					SQLExpressionLikeTemplate sQLExpressionLikeTemplate = (SQLExpressionLikeTemplate)node1;
					SQLExpressionLikeTemplate sQLExpressionLikeTemplate2 = (SQLExpressionLikeTemplate)node2;
					if (sQLExpressionLikeTemplate.Like.Equals(sQLExpressionLikeTemplate2.LikeOperator)) {
						result = ActiveQueryBuilderHelper.AreNodesEqual(sQLExpressionLikeTemplate.Like, sQLExpressionLikeTemplate2.Like, caseSensitive);
						return result;
					}
					result = false;
					return result;
				} else {
					if (node1 is SQLExpressionExpressionItem)
					{
						result = ActiveQueryBuilderHelper.AreNodesEqual(((SQLExpressionExpressionItem)node1).LExpression, ((SQLExpressionExpressionItem)node2).LExpression, caseSensitive);
						return result;
					}
					result = false;
				}
			}
			return result;
		}

		/// <summary>
		/// Uses "dbo" as the schema for names that have no schema part.
		/// </summary>
		internal static string GetSchemaQualifiedTableName(string name)
		{
			return ActiveQueryBuilderHelper.GetSchemaQualifiedTableName(name, "dbo");
		}

		/// <summary>
		/// The last part is the table and the second to last is the schema. "sales.dbo.Orders"
		/// gives "dbo.Orders", and "Orders" gives "dbo.Orders" with the default schema.
		/// </summary>
		internal static string GetSchemaQualifiedTableName(string name, string defaultSchema)
		{
			string tableName;
			string schema = defaultSchema;
			if (name.Contains(".")) {
				string[] parts = name.Split('.');
				tableName = parts.Last<string>();
				schema = parts[checked(parts.Length - 2)];
			} else {
				tableName = name;
			}
			return schema + "." + tableName;
		}

		/// <summary>
		/// The comparer gets the item's schema name when the item has a schema, so names written
		/// with or without that schema can be compared.
		/// </summary>
		internal static bool IsMetadataItemNameEqual(MetadataItem MetadataItem, string name, bool caseSensitive)
		{
			TableNameStringComparer tableNameStringComparer;
			if (MetadataItem.Schema != null)
			{
				tableNameStringComparer = new TableNameStringComparer(caseSensitive, MetadataItem.SchemaName());
			}
			else
			{
				tableNameStringComparer = new TableNameStringComparer(caseSensitive);
			}
			return tableNameStringComparer.Equals(MetadataItem.Name, name);
		}

		/// <summary>
		/// Accepts four spellings of the field's name: database.schema.table.field,
		/// schema.table.field, table.field or field. For example, "dbo.Orders.Id" matches field Id
		/// of Orders in schema dbo.
		/// </summary>
		internal static bool IsMetadataFieldNameEqual(MetadataItem MetadataItem, MetadataField MetadataField, string name, bool caseSensitive)
		{
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			return name.Equals(string.Concat(new string[]
			{
				MetadataItem.DataBaseName(),
				".",
				MetadataItem.SchemaName(),
				".",
				MetadataItem.Name,
				".",
				MetadataField.Name
			}), ordinalComparison) || name.Equals(string.Concat(new string[]
			{
				MetadataItem.SchemaName(),
				".",
				MetadataItem.Name,
				".",
				MetadataField.Name
			}), ordinalComparison) || name.Equals(MetadataItem.Name + "." + MetadataField.Name, ordinalComparison) || name.Equals(MetadataField.Name, ordinalComparison);
		}

		/// <summary>
		/// A null column matches only a null field. Otherwise it matches on equal expression text
		/// (binary comparison), on the same metadata object with an equal column name, or on the
		/// column expression being one of the qualified spellings of the field.
		/// </summary>
		public static bool DoesOutputColumnEqualField(StatisticsOutputColumn column, MetadataField field, MetadataItem MetadataItem, bool caseSensitive)
		{
			bool result;
			if (column == null) {
				result = (field == null);
			} else if (field == null) {
				result = false;
			} else {
				StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
				result = (Operators.CompareString(field.Expression, column.Expression, false) == 0 || ((column.MetadataObject != null && column.MetadataObject.Equals(MetadataItem) && field.Name.Equals(column.ColumnName, ordinalComparison)) || ActiveQueryBuilderHelper.IsMetadataFieldNameEqual(MetadataItem, field, column.Expression, caseSensitive)));
			}
			return result;
		}

		/// <summary>
		/// Both arguments are null-checked, but only the builder's container is used:
		/// LoadAll(false) loads the metadata through the builder's provider.
		/// </summary>
		public static void loadMetadataFromDatabase(QueryBuilder queryBuilder, IDbConnection dbConnection)
		{
			if (queryBuilder == null) {
				throw new ArgumentNullException("queryBuilder");
			}
			if (dbConnection == null) {
				throw new ArgumentNullException("dbConnection");
			}
			queryBuilder.MetadataContainer.LoadAll(false);
		}

		/// <summary>
		/// OrderBy puts real tables (false) before virtual tables (true), so real tables are in the
		/// container before virtual-table expressions are parsed against it. The load type is
		/// LoadFromDataBase when a metadata provider exists or the connection's load mode is not
		/// None, and None otherwise.
		/// </summary>
		private static void AddMetadataItems(QueryBuilder qb, DBModel dbModel, Connection connection)
		{
			using (IEnumerator<DBTable> enumerator = dbModel.DBTables.OrderBy(t => t.IsVirtualTable).GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					DBTable tableDb = enumerator.Current;
					MetadataLoadType loadType = MetadataLoadType.None;
					if (qb.MetadataProvider != null)
					{
						loadType = MetadataLoadType.LoadFromDataBase;
					}
					else if (connection.LoadModelMode != ModelLoadMode.None)
					{
						loadType = MetadataLoadType.LoadFromDataBase;
					}
					ActiveQueryBuilderHelper.BuildMetadataTable(qb, tableDb, connection, loadType);
				}
			}
		}

		/// <summary>
		/// Two passes. First, each table's own relationships are added; InsightExceptions are
		/// collected, and the first one is thrown after every table has been tried. Second,
		/// model-level relationships whose names were not added in the first pass are added,
		/// matching ends by name even without a schema. A relationship is skipped if either end is
		/// not found.
		/// </summary>
		private static void AddMetadataRelationships(MetadataContainer metadataContainer, DBModel dbModel, Connection connection)
		{
			RelationshipCollection relationshipCollection = new RelationshipCollection();
			List<Exception> errors = new List<Exception>();
			using (IEnumerator<DBTable> enumerator = dbModel.DBTables.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					DBTable current = enumerator.Current;
					MetadataItem metadataObjectFromDBTable = ActiveQueryBuilderHelper.GetMetadataObjectFromDBTable(metadataContainer, current, connection.DataProvider.CaseSensitive);
					IList<Relationship> relationships = current.GetRelationships();
					try
					{
						ActiveQueryBuilderHelper.AddMetadataRelationships(metadataObjectFromDBTable, relationships, connection);
						relationshipCollection.AddRange(relationships, false);
					}
					catch (InsightException ex)
					{
						ProjectData.SetProjectError(ex);
						errors.Add(ex);
						ProjectData.ClearProjectError();
					}
				}
			}
			// If any table failed, the second pass does not run.
			if (errors.Any<Exception>())
			{
				throw errors.First<Exception>();
			}
			bool caseSensitive = connection.DataProvider.CaseSensitive;
			using (IEnumerator<Relationship> relationshipEnumerator = dbModel.Relationships.GetEnumerator())
			{
				while (relationshipEnumerator.MoveNext())
				{
					Relationship relationship = relationshipEnumerator.Current;
					if (!relationshipCollection.Contains(relationship.Name, caseSensitive))
					{
						MetadataObject metadataObjectFromName = ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, relationship.FromObjectName, caseSensitive, true);
						MetadataObject metadataObjectFromName2 = ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, relationship.ToObjectName, caseSensitive, true);
						if (metadataObjectFromName != null && metadataObjectFromName2 != null)
						{
							ActiveQueryBuilderHelper.AddMetadataRelationship(metadataObjectFromName, metadataObjectFromName2, relationship);
						}
					}
				}
			}
		}

		/// <summary>
		/// Each target is resolved through the model's table of that name when one exists,
		/// otherwise by name in the container. A target that cannot be found throws an
		/// InsightException that names it, which the caller collects.
		/// </summary>
		private static void AddMetadataRelationships(MetadataItem table, IEnumerable<IRelationship> relationships, Connection connection)
		{
			using (IEnumerator<IRelationship> enumerator = relationships.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IRelationship current = enumerator.Current;
					Relationship relationship = new Relationship(current);
					DBTable dBTable = relationship.GetModel().DBTables[current.ToObjectName, connection.DataProvider.CaseSensitive];
					MetadataObject metadataItem;
					if (dBTable == null)
					{
						metadataItem = ActiveQueryBuilderHelper.GetMetadataObjectFromName(table.MetadataContainer, current.ToObjectName, connection.DataProvider.CaseSensitive);
					}
					else
					{
						metadataItem = ActiveQueryBuilderHelper.GetMetadataObjectFromDBTable(table.MetadataContainer, dBTable, connection.DataProvider.CaseSensitive);
					}
					if (metadataItem != null)
					{
						ActiveQueryBuilderHelper.AddMetadataRelationship(table, metadataItem, relationship);
					}
					else
					{
						throw new InsightException("Table '" + current.ToObjectName + "' does not exist.");
					}
				}
			}
		}

		/// <summary>
		/// A virtual table uses its bare name. For a real table the database is added only when a
		/// schema is present: database "Sales", schema "dbo" and name "Orders" give
		/// "Sales.dbo.Orders", but with no schema the result is "Orders".
		/// </summary>
		private static string getFullTableName(DBTable dbTable, Connection connection)
		{
			string empty = string.Empty;
			if (dbTable.IsVirtualTable)
			{
				empty = dbTable.Name;
			}
			else
			{
				if (!string.IsNullOrWhiteSpace(dbTable.Schema))
				{
					if (!string.IsNullOrWhiteSpace(connection.Database))
					{
						empty = empty + connection.Database + ".";
					}
					empty = empty + dbTable.Schema + ".";
				}
				empty += dbTable.Name;
			}
			return empty;
		}

		/// <summary>
		/// Acts only when the first select has exactly one visible data source. Each model column
		/// without an expression that comes from the XML model is added to that select if it is
		/// missing and the table has a field of that name. The second select then gets a NULL
		/// column with the same alias, so both parts of the union keep the same number of columns.
		/// </summary>
		private static void EnsureSelectTableColumns(DBTable dbTable, UnionSubQuery firstSelect, UnionSubQuery secondSelect)
		{
			IEnumerable<DataSource> visibleDataSources = firstSelect.FromClause.GetVisibleDataSources();

			// With zero or several visible sources there is no single table to take fields from,
			// so nothing is added.
			if (visibleDataSources.Count() == 1)
			{
				var metadataTable = visibleDataSources.Single().MetadataObject;
				using (IEnumerator<DBColumn> enumerator = dbTable.DBColumns.Where(dbc => dbc.Expression == null && dbc.IsFromXMLModel).GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						var dbColumn = enumerator.Current;
						// Presence is tested as a substring of the select list text, so "Id"
						// counts as present when "OrderId" is already selected.
						if (!firstSelect.SelectListString.Contains(dbColumn.Name))
						{
							MetadataField metadataField = metadataTable.Items.Fields.FirstOrDefault((MetadataField mdf) => Operators.CompareString(mdf.Name, dbColumn.Name, false) == 0);
							if (metadataField != null)
							{
								firstSelect.AddField(metadataTable, metadataField);
								if (secondSelect != null)
								{
									QueryColumnListItem queryColumnListItem = secondSelect.QueryColumnList.AddExpression("NULL");
									queryColumnListItem.Select = true;
									queryColumnListItem.AliasString = dbColumn.Name;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Null expression gives null. An expression that names its own table throws. Blank text is
		/// returned trimmed. Text starting with SELECT is wrapped in parentheses. Other text not
		/// enclosed in parentheses is returned as it is, without parsing. Anything else is parsed
		/// by the builder, has missing model columns added, and is returned as the builder's SQL.
		/// </summary>
		private static string GetResolvedTableExpression(QueryBuilder qb, DBTable dbTable, Connection connection)
		{
			string result;
			if (dbTable.Expression == null)
			{
				result = null;
			}
			else
			{
				// Whole-word test: a table "Sales" whose expression mentions "Sales" throws, but
				// one that mentions only "SalesLines" does not.
				if (Regex.IsMatch(dbTable.Expression.Text, "\\b" + dbTable.Name + "\\b"))
				{
					throw new ArgumentException(string.Format("The DataTable '{0}' does not have a valid expression: Virtual Tables cannot refer to themselves.", dbTable.Name));
				}
				string expressionText = dbTable.Expression.Text.Trim();
				if (string.IsNullOrWhiteSpace(expressionText))
				{
					result = expressionText;
				}
				else
				{
					if (expressionText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase))
					{
						expressionText = "(" + expressionText + ")";
					}
					else if (!expressionText.StartsWith("(") || !expressionText.EndsWith(")"))
					{
						result = expressionText;
						return result;
					}
					// Parameter placeholders become plain identifiers for the parser. With prefix
					// "@", "{@Year}" becomes "@Year_Literal".
					expressionText = Regex.Replace(expressionText, "{(" + connection.DataProvider.ParameterPrefix + "\\w+)}", "$1_Literal");
					// Assigning the SQL makes the builder parse it. A SQLParsingException reaches
					// AddMetadataTable, which wraps it with the table's alias.
					qb.SQL = expressionText;
					UnionSubQuery unionSubQuery = null;
					UnionSubQuery secondSelect = null;
					if (qb.Query.PlainUnionSubQueries.Count > 0)
					{
						if (qb.Query.PlainUnionSubQueries.Count == 1)
						{
							unionSubQuery = qb.Query.FirstSelect();
						}
						else
						{
							// For a union, the break leaves only the inner column loop, so the
							// outer loop goes on, and the last sub-query that references a model
							// column by field name is the one kept.
							foreach (UnionSubQuery usQuery in qb.Query.PlainUnionSubQueries)
							{
								using (IEnumerator<DBColumn> columnEnumerator = dbTable.DBColumns.Where(dbc => dbc.Expression == null && dbc.IsFromXMLModel).GetEnumerator())
								{
									while (columnEnumerator.MoveNext())
									{
										var dbColumn = columnEnumerator.Current;
										if (usQuery.QueryColumnList.ToList().Any((QueryColumnListItem qcli) => qcli.ExpressionField != null && Operators.CompareString(qcli.ExpressionField.Name, dbColumn.Name, false) == 0))
										{
											unionSubQuery = usQuery;
											break;
										}
									}
								}
							}
							if (unionSubQuery == null)
							{
								unionSubQuery = qb.Query.FirstSelect();
							}
							// The first other sub-query receives the NULL columns. With three or
							// more parts in the union, only that one is padded.
							foreach (UnionSubQuery unionSubQuery2 in qb.Query.PlainUnionSubQueries)
							{
								if (unionSubQuery2 != unionSubQuery)
								{
									secondSelect = unionSubQuery2;
									break;
								}
							}
						}
						ActiveQueryBuilderHelper.EnsureSelectTableColumns(dbTable, unionSubQuery, secondSelect);
					}
					result = qb.SQL;
				}
			}
			return result;
		}

		/// <summary>
		/// Looks for an existing object of the same kind (real or virtual) with case-sensitive
		/// matching; a new table is added under its full name only when none is found. The DBTable
		/// is linked to the object only when it already existed. An expression parse failure is
		/// rethrown as an InsightException that names the table's alias.
		/// </summary>
		private static MetadataObject AddMetadataTable(QueryBuilder qb, DBTable dbTable, Connection connection)
		{
			MetadataObject metadataObjectFromDBTable = ActiveQueryBuilderHelper.GetMetadataObjectFromDBTable(qb.MetadataContainer, dbTable, true);
			if ((object)metadataObjectFromDBTable == null)
			{
				string fullTableName = ActiveQueryBuilderHelper.getFullTableName(dbTable, connection);
				metadataObjectFromDBTable = qb.MetadataContainer.Items.AddTable(fullTableName);
				if (dbTable.IsVirtualTable)
				{
					string.Intern(fullTableName);
				}
			}
			else
			{
				dbTable.MetaDataObject = metadataObjectFromDBTable;
			}
			metadataObjectFromDBTable.AltName = dbTable.AlternativeName;
			if (dbTable.Expression != null)
			{
				try
				{
					metadataObjectFromDBTable.Expression = ActiveQueryBuilderHelper.GetResolvedTableExpression(qb, dbTable, connection);
				}
				catch (SQLParsingException ex)
				{
					ProjectData.SetProjectError(ex);
					string message = string.Format("The DataTable '{0}' does not have a valid expression.", dbTable.Alias);
					throw new InsightException(message, ex);
				}
			}
			return metadataObjectFromDBTable;
		}

		internal static void BuildMetadataTable(QueryBuilder qb, DBTable dbTable, Connection connection, MetadataLoadType loadType)
		{
			ActiveQueryBuilderHelper.BuildMetadataTable(qb, dbTable, connection, loadType, connection.ConnectionNo);
		}

		/// <summary>
		/// schemaCacheKey selects the ODBC schema cache entry; the other overload passes the
		/// connection number. Exceptions from field loading are wrapped with the table's alias,
		/// while those from AddMetadataTable propagate as they are.
		/// </summary>
		internal static void BuildMetadataTable(QueryBuilder qb, DBTable dbTable, Connection connection, MetadataLoadType loadType, int schemaCacheKey)
		{
			MetadataObject metadataObject = ActiveQueryBuilderHelper.AddMetadataTable(qb, dbTable, connection);
			try
			{
				if (metadataObject != null)
				{
					ActiveQueryBuilderHelper.AddMetadataFields(metadataObject, dbTable.DBColumns, connection, loadType, schemaCacheKey);
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				throw new InsightException(string.Format("Error loading DataColumns for the DataTable '{0}'.", dbTable.Alias), ex);
			}
		}

		/// <summary>
		/// The connection is opened on each call and closed in finally. The column schema is
		/// fetched only when the key is not yet cached; if two threads race, TryAdd keeps the first
		/// table and discards the other. Rows are matched by case-sensitive equality of TABLE_NAME
		/// with the table's Name.
		/// </summary>
		private static void LoadMetadaFieldsFromODBC(MetadataObject table, OdbcConnection connection, int cacheKey)
		{
			try
			{
				connection.Open();
				if (!ActiveQueryBuilderHelper.connectionSchemaCache.ContainsKey(cacheKey))
				{
					ActiveQueryBuilderHelper.connectionSchemaCache.TryAdd(cacheKey, connection.GetSchema("Columns"));
				}
				IEnumerable<DataRow> rows = from DataRow r in ActiveQueryBuilderHelper.connectionSchemaCache[cacheKey].Rows
				where table.Name.Equals(RuntimeHelpers.GetObjectValue(r["TABLE_NAME"]))
				select r;
				using (IEnumerator<DataRow> enumerator = rows.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						DataRow current = enumerator.Current;
						table.AddField(Convert.ToString(RuntimeHelpers.GetObjectValue(current["COLUMN_NAME"])));
					}
				}
			}
			finally
			{
				connection.Close();
			}
		}

		public static void ClearODBCCache()
		{
			ActiveQueryBuilderHelper.connectionSchemaCache.Clear();
		}

		/// <summary>
		/// Keys of a ConcurrentDictionary are a snapshot, so removing entries while walking them is
		/// allowed. Every key not in exceptKeys is dropped.
		/// </summary>
		public static void ClearODBCCache(ICollection<int> exceptKeys)
		{
			using (var enumerator = ActiveQueryBuilderHelper.connectionSchemaCache.Keys.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					int key = enumerator.Current;
					if (!exceptKeys.Contains(key))
					{
						DataTable dataTable;
						ActiveQueryBuilderHelper.connectionSchemaCache.TryRemove(key, out dataTable);
					}
				}
			}
		}

		private static string GetFixedExpressionText(string expressionText, string parameterPrefix)
		{
			if (expressionText == null)
			{
				throw new ArgumentNullException("expressionText");
			}
			return Regex.Replace(expressionText, "{(" + parameterPrefix + "\\w+)}", "$1_Literal");
		}

		/// <summary>
		/// Fields are loaded from the source only when the table has none yet or ODBC loading is
		/// requested, and only for real tables. Model columns are then merged: a missing field is
		/// added; an expression is set on new fields; an existing field with a different expression
		/// throws. An expression equal to the column's own name counts as no expression.
		/// </summary>
		private static void AddMetadataFields(MetadataObject table, IEnumerable<IDBColumn> columns, Connection connection, MetadataLoadType loadType, int schemaCacheKey)
		{
			if (!table.Items.Fields.Any<MetadataField>() || loadType.HasFlag(MetadataLoadType.LoadFromODBC))
			{
				if (table.Expression == null)
				{
					// The count taken before LoadAll shows whether the database load added fields;
					// ODBC is tried only when it added none and the connection is an
					// OdbcConnection.
					int fieldCount = table.Items.Fields.Count;
					if (loadType.HasFlag(MetadataLoadType.LoadFromDataBase))
					{
						table.LoadAll(true);
					}
					if (loadType.HasFlag(MetadataLoadType.LoadFromODBC) && table.Items.Fields.Count <= fieldCount)
					{
						OdbcConnection odbcConnection = connection.GetDBConnection() as OdbcConnection;
						if (odbcConnection != null)
						{
							ActiveQueryBuilderHelper.LoadMetadaFieldsFromODBC(table, odbcConnection, schemaCacheKey);
						}
					}
				}
			}
			using (IEnumerator<IDBColumn> enumerator = columns.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					// Each column is cast to DBColumn, so an IDBColumn of any other type throws
					// InvalidCastException.
					DBColumn dBColumn = (DBColumn)enumerator.Current;
					bool hasExpression = dBColumn.Expression != null && !dBColumn.Expression.Text.Equals(dBColumn.Name, connection.OrdinalStringComparison);
					bool isNewField = false;
					MetadataField metadataField = table.Items.GetFieldByName(dBColumn.Name);
					if (metadataField == null)
					{
						metadataField = table.AddField(dBColumn.Name);
						isNewField = true;
					}
					if (hasExpression)
					{
						string fixedExpressionText = ActiveQueryBuilderHelper.GetFixedExpressionText(dBColumn.Expression.Text, connection.DataProvider.ParameterPrefix);
						if (isNewField)
						{
							metadataField.Expression = fixedExpressionText;
						}
						else if (!fixedExpressionText.Equals(metadataField.Expression))
						{
							throw new InsightException(string.Format("Cannot apply the expression for DataColumn '{0}' as a column with the same name already exists for this table in the database.", dBColumn.Name));
						}
					}
					metadataField.AltName = dBColumn.AlternativeName;
				}
			}
		}

		/// <summary>
		/// Both sides start as Single. Many-to-one or many-to-many makes the referenced side
		/// Multiple; one-to-many or many-to-many makes the owning side Multiple. So many-to-many
		/// gives Multiple on both sides.
		/// </summary>
		private static void AddMetadataRelationship(MetadataItem fromTable, MetadataObject toTable, Relationship relationship)
		{
			MetadataForeignKey metadataForeignKey = fromTable.AddForeignKey(relationship.Name);
			metadataForeignKey.ReferencedObject = toTable;
			metadataForeignKey.Cardinality = MetadataForeignKeyCardinality.Single;
			metadataForeignKey.ReferencedCardinality = MetadataForeignKeyCardinality.Single;
			if (relationship.IsManyToOne | relationship.IsManyToMany)
			{
				metadataForeignKey.ReferencedCardinality = MetadataForeignKeyCardinality.Multiple;
			}
			if (relationship.IsOneToMany | relationship.IsManyToMany)
			{
				metadataForeignKey.Cardinality = MetadataForeignKeyCardinality.Multiple;
			}
			ActiveQueryBuilderHelper.AddMetadataKeys(metadataForeignKey, relationship);
		}

		/// <summary>
		/// From columns go into Fields and target columns into ReferencedFields, in the same order.
		/// Items at the same position form a join pair, which AddJoin relies on when it matches
		/// them by index.
		/// </summary>
		private static void AddMetadataKeys(MetadataForeignKey MetadataForeignKey, Relationship relationship)
		{
			using (IEnumerator<DBColumn> enumerator = relationship.FromDBColumns.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IDBColumn dBColumn = enumerator.Current;
					MetadataForeignKey.Fields.Add(dBColumn.Name);
				}
			}
			using (IEnumerator<DBColumn> columnEnumerator = relationship.ToDBColumns.GetEnumerator())
			{
				while (columnEnumerator.MoveNext())
				{
					IDBColumn dBColumn = columnEnumerator.Current;
					MetadataForeignKey.ReferencedFields.Add(dBColumn.Name);
				}
			}
		}

		internal static IEnumerable<MetadataItem> GetMetadataObjectsFromDataSourceObjects(QueryBuilder qb, bool caseSensitive)
		{
			return ActiveQueryBuilderHelper.GetMetadataObjectsFromDataSourceObjects(qb.Query.FirstSelect().FromClause, qb.MetadataContainer, caseSensitive);
		}

		/// <summary>
		/// Scans from the end and returns the last entry that is a UnionSubQuery, or null if there
		/// is none or the group is empty.
		/// </summary>
		public static UnionSubQuery GetLastSelect(UnionGroup query)
		{
			if (query == null) {
				throw new ArgumentNullException("query");
			}
			UnionSubQuery result;
			for (int i = query.Count - 1; i >= 0; i = checked(i + -1)) {
				if (query[i] is UnionSubQuery) {
					result = (UnionSubQuery)query[i];
					return result;
				}
			}
			result = null;
			return result;
		}

		/// <summary>
		/// Validates the inputs, builds a join tree rooted at the first FROM item, and returns the
		/// path from that root to dataSource. For example, Orders joined to Customers joined to
		/// Regions aliased "r" gives "Orders;Customers;r". The result is null when dataSource is
		/// not reachable through links.
		/// </summary>
		public static string GetTablePath(MetadataContainer metadataContainer, DataSourceGroup dataSourceObjects, DataSource dataSource, bool caseSensitive)
		{
			if (metadataContainer == null)
			{
				throw new ArgumentNullException("metadataContainer");
			}
			if (dataSourceObjects == null)
			{
				throw new ArgumentNullException("dataSourceObjects");
			}
			if (dataSourceObjects.Count == 0)
			{
				throw new ArgumentException("From clause contains no items!", "dataSourceObjects");
			}
			return ActiveQueryBuilderHelper.GetTablePath(ActiveQueryBuilderHelper.GetJoinTree(metadataContainer, dataSourceObjects, caseSensitive), metadataContainer, dataSource, caseSensitive);
		}

		private static string GetTablePath(TreeNode<DataSourceBase> treeNode, MetadataContainer metadataContainer, DataSource dataSource, bool caseSensitive)
		{
			string result;
			if (treeNode.Data == dataSource)
			{
				if (string.IsNullOrWhiteSpace(dataSource.Alias))
				{
					// Without an alias the target is cast to DataSourceObject, so a target of
					// another kind must have an alias.
					result = ((DataSourceObject)dataSource).DatabaseObject.QualifiedName;
				}
				else
				{
					result = dataSource.Alias;
				}
			}
			else
			{
				using (IEnumerator<TreeNode<DataSourceBase>> enumerator = treeNode.Children.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						// The first child branch that returns a path wins, and this node's name is
						// put in front of it.
						string path = ActiveQueryBuilderHelper.GetTablePath(enumerator.Current, metadataContainer, dataSource, caseSensitive);
						if (!string.IsNullOrWhiteSpace(path))
						{
							if (treeNode.Data is DataSourceObject && ((DataSourceObject)treeNode.Data).DatabaseObject != null)
							{
								path = ((DataSourceObject)treeNode.Data).DatabaseObject.QualifiedName + ";" + path;
							}
							else
							{
								path = treeNode.Data.DataSourceName + ";" + path;
							}
							result = path;
							return result;
						}
					}
				}
				result = null;
			}
			return result;
		}

		/// <summary>
		/// The root is the first FROM item; First throws on an empty group, which is why
		/// GetTablePath rejects empty groups before calling this.
		/// </summary>
		internal static Tree<DataSourceBase> GetJoinTree(MetadataContainer metadataContainer, DataSourceGroup dataSourceObjects, bool caseSensitive)
		{
			return ActiveQueryBuilderHelper.GetJoinTree(metadataContainer, dataSourceObjects, dataSourceObjects.Items.First<DataSourceBase>(), caseSensitive);
		}

		internal static Tree<DataSourceBase> GetJoinTree(MetadataContainer metadataContainer, DataSourceGroup dataSourceObjects, DataSourceBase dataSource, bool caseSensitive)
		{
			Tree<DataSourceBase> tree = new Tree<DataSourceBase>();
			tree.Data = dataSource;
			ActiveQueryBuilderHelper.AddJoinTreeChildren(tree, metadataContainer, dataSourceObjects, caseSensitive);
			return tree;
		}

		/// <summary>
		/// Children are the right sides of links whose left side is this node, added depth first,
		/// so the tree follows links in their written direction only.
		/// </summary>
		private static void AddJoinTreeChildren(TreeNode<DataSourceBase> treeNode, MetadataContainer metadataContainer, DataSourceGroup dataSourceObjects, bool caseSensitive)
		{
			using (List<Link>.Enumerator enumerator = dataSourceObjects.Links.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					Link link = enumerator.Current;
					if (link.LeftDatasource == treeNode.Data)
					{
						ActiveQueryBuilderHelper.AddJoinTreeChildren(treeNode.AddChildNode(link.RightDatasource), metadataContainer, dataSourceObjects, caseSensitive);
					}
				}
			}
		}

		/// <summary>
		/// Collects the tables joined directly from dataSource. Right-side objects are resolved to
		/// metadata and deduplicated by full name; right-side queries are searched recursively.
		/// Nested queries and groups in the item list are also searched for links from the same
		/// dataSource.
		/// </summary>
		internal static SQLTableCollection GetJoinedTables(MetadataContainer metadataContainer, DataSourceGroup dataSourceObjects, DataSource dataSource, bool caseSensitive)
		{
			SQLTableCollection sQLTableCollection = new SQLTableCollection(caseSensitive);
			using (List<Link>.Enumerator enumerator = dataSourceObjects.Links.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					Link link = enumerator.Current;
					if (link.LeftDatasource == dataSource)
					{
						if (link.RightDatasource is DataSourceQuery)
						{
							DataSourceQuery dataSourceQuery = (DataSourceQuery)link.RightDatasource;
							sQLTableCollection.AddRange(ActiveQueryBuilderHelper.GetJoinedTables(metadataContainer, dataSourceQuery.Query.FirstSelect().FromClause, dataSource, caseSensitive));
							dataSourceQuery = null;
						}
						else if (link.RightDatasource is DataSourceObject)
						{
							SQLTable item = default(SQLTable);
							item.DataSource = link.RightDatasource;
							item.MetadataTable = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSourceObject((DataSourceObject)link.RightDatasource, metadataContainer, caseSensitive);
							if (item.MetadataTable != null && !sQLTableCollection.Contains(item.MetadataTable.NameFull))
							{
								sQLTableCollection.Add(item);
							}
						}
					}
				}
			}
			using (List<DataSourceBase>.Enumerator dataSourceEnumerator = dataSourceObjects.Items.GetEnumerator())
			{
				while (dataSourceEnumerator.MoveNext())
				{
					DataSourceBase current = dataSourceEnumerator.Current;
					if (current is DataSourceQuery)
					{
						DataSourceQuery dataSourceQuery2 = (DataSourceQuery)current;
						sQLTableCollection.AddRange(ActiveQueryBuilderHelper.GetJoinedTables(metadataContainer, dataSourceQuery2.Query.FirstSelect().FromClause, dataSource, caseSensitive));
						dataSourceQuery2 = null;
					}
					else if (current is DataSourceGroup)
					{
						sQLTableCollection.AddRange(ActiveQueryBuilderHelper.GetJoinedTables(metadataContainer, (DataSourceGroup)current, dataSource, caseSensitive));
					}
				}
			}
			return sQLTableCollection;
		}

		/// <summary>
		/// When no metadata matches, the data source is found by alias (binary comparison, at any
		/// depth) and its metadata is used. When metadata matches, the source is found by alias or
		/// name with case ignored. Without exactMatch, the lookup falls back to the first source
		/// for that metadata; a previously found source bound to other metadata is then dropped, so
		/// the caller joins a new one.
		/// </summary>
		public static SQLTable GetTableDefintionFromDbTable(QueryBuilderContext qbContext, IDBTable table, bool exactMatch)
		{
			SQLTable result = default(SQLTable);
			result.MetadataTable = ActiveQueryBuilderHelper.GetMetadataObjectFromDBTable(qbContext.QueryBuilder.MetadataContainer, table, qbContext.CaseSensitive);
			if (result.MetadataTable == null)
			{
				result.DataSource = ActiveQueryBuilderHelper.GetDataSourceFromAlias(qbContext.FirstSelect.FromClause, table.Alias);
				if (result.DataSource != null)
				{
					result.MetadataTable = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSource(result.DataSource, qbContext);
				}
			}
			else
			{
				result.DataSource = ActiveQueryBuilderHelper.GetDataSourceByAlias(qbContext.FirstSelect.FromClause, table.Alias);
				if ((result.DataSource == null || (!result.MetadataTable.Equals(result.DataSource.MetadataObject) && table.Expression == null)) && !exactMatch)
				{
					DataSource dataSourceFromMetadataItem = ActiveQueryBuilderHelper.GetDataSourceFromMetadataItem(qbContext.FirstSelect.FromClause, result.MetadataTable, qbContext.CaseSensitive);
					if (dataSourceFromMetadataItem != null && (table.Expression != null || string.IsNullOrWhiteSpace(dataSourceFromMetadataItem.Alias)))
					{
						result.DataSource = dataSourceFromMetadataItem;
					}
					else if ((result.DataSource != null) && (result.DataSource.MetadataObject != null))
					{
						result.DataSource = null;
					}
				}
			}
			return result;
		}

		internal static MetadataObject GetMetadataObjectFromDataSource(DataSource datasource, QueryBuilderContext qbContext)
		{
			MetadataObject result;
			if (datasource is DataSourceObject)
			{
				result = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSourceObject((DataSourceObject)datasource, qbContext.QueryBuilder.MetadataContainer, qbContext.CaseSensitive);
			}
			else
			{
				result = datasource.MetadataObject;
			}
			return result;
		}

		/// <summary>
		/// Three attempts, in order: the bound metadata object, the fully qualified name, then the
		/// non-qualified name.
		/// </summary>
		public static MetadataObject GetMetadataObjectFromDataSourceObject(DataSourceObject dataSourceObject, MetadataContainer metadataContainer, bool caseSensitive)
		{
			if (dataSourceObject == null)
			{
				throw new ArgumentNullException("dataSourceObject");
			}
			MetadataObject metadataObject = dataSourceObject.MetadataObject;
			if (metadataObject == null)
			{
				metadataObject = ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, dataSourceObject.DatabaseObject.QualifiedName, caseSensitive);
			}
			if (metadataObject == null)
			{
				metadataObject = ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, dataSourceObject.DatabaseObject.NonQualifiedNameNames, caseSensitive);
			}
			return metadataObject;
		}

		/// <summary>
		/// For a source with no bound object, each database object it uses is fully loaded first,
		/// then the fields recorded in its statistics are returned. That LINQ query is deferred and
		/// runs when the caller enumerates it.
		/// </summary>
		public static IEnumerable<MetadataField> GetMetadataFieldsFromDataSourceObject(DataSource dataSourceObject)
		{
			if (dataSourceObject == null)
			{
				throw new ArgumentNullException("dataSourceObject");
			}
			IEnumerable<MetadataField> result;
			if (dataSourceObject.MetadataObject == null)
			{
				using (var enumerator = dataSourceObject.Statistics.UsedDatabaseObjects.Where(delegate(StatisticsDatabaseObject item)
				{
					return item.MetadataObject != null;
				}).Select(delegate(StatisticsDatabaseObject item)
				{
					return item.MetadataObject;
				}).GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						MetadataObject current = enumerator.Current;
						current.LoadAll(true);
					}
				}
				result = from item in dataSourceObject.Statistics.UsedDatabaseObjectFields
				where item.MetadataField != null
				select item.MetadataField;
			}
			else
			{
				result = dataSourceObject.MetadataObject.Items.Fields;
			}
			return result;
		}

		/// <summary>
		/// Flattens the FROM clause. Objects are resolved, and unresolved ones are skipped; the
		/// first select of each derived query and each nested group are searched recursively. Any
		/// other kind of item throws NotImplementedException.
		/// </summary>
		internal static IEnumerable<MetadataObject> GetMetadataObjectsFromDataSourceObjects(DataSourceGroup dataSourceObjects, MetadataContainer metadataContainer, bool caseSensitive)
		{
			List<MetadataObject> metadataObjects = new List<MetadataObject>();
			using (List<DataSourceBase>.Enumerator enumerator = dataSourceObjects.Items.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					DataSourceBase current = enumerator.Current;
					if (current is DataSourceObject)
					{
						MetadataObject metadataObjectFromDataSourceObject = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSourceObject((DataSourceObject)current, metadataContainer, caseSensitive);
						if (metadataObjectFromDataSourceObject != null)
						{
							metadataObjects.Add(metadataObjectFromDataSourceObject);
						}
					}
					else if (current is DataSourceQuery)
					{
						DataSourceQuery dataSourceQuery = (DataSourceQuery)current;
						metadataObjects.AddRange(ActiveQueryBuilderHelper.GetMetadataObjectsFromDataSourceObjects(dataSourceQuery.Query.FirstSelect().FromClause, metadataContainer, caseSensitive));
						dataSourceQuery = null;
					}
					else
					{
						if (!(current is DataSourceGroup))
						{
							throw new NotImplementedException();
						}
						metadataObjects.AddRange(ActiveQueryBuilderHelper.GetMetadataObjectsFromDataSourceObjects((DataSourceGroup)current, metadataContainer, caseSensitive));
					}
				}
			}
			return metadataObjects;
		}

		/// <summary>
		/// A virtual table matches only objects that have an expression tree, by bare name. A real
		/// table matches only objects without one, by "schema.name", for example "dbo.Orders".
		/// </summary>
		internal static MetadataObject GetMetadataObjectFromDBTable(MetadataContainer metadataContainer, DBTable dbTable, bool caseSensitive)
		{
			TableSearchType tablesToSearch;
			string name;
			if (dbTable.IsVirtualTable)
			{
				tablesToSearch = TableSearchType.OnlyVirtualTables;
				name = dbTable.TableName;
			}
			else
			{
				tablesToSearch = TableSearchType.OnlyRealTables;
				string schemaPrefix;
				if (!string.IsNullOrWhiteSpace(dbTable.Schema))
				{
					schemaPrefix = dbTable.Schema + ".";
				}
				else
				{
					schemaPrefix = string.Empty;
				}
				name = schemaPrefix + dbTable.TableName;
			}
			return ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, name, caseSensitive, false, tablesToSearch);
		}

		/// <summary>
		/// Same as the DBTable overload, except that a non-null Expression marks the table as
		/// virtual.
		/// </summary>
		internal static MetadataObject GetMetadataObjectFromDBTable(MetadataContainer metadataContainer, IDBTable dbTable, bool caseSensitive)
		{
			TableSearchType tablesToSearch;
			string name;
			if (dbTable.Expression != null)
			{
				tablesToSearch = TableSearchType.OnlyVirtualTables;
				name = dbTable.TableName;
			}
			else
			{
				tablesToSearch = TableSearchType.OnlyRealTables;
				string schemaPrefix;
				if (!string.IsNullOrWhiteSpace(dbTable.Schema))
				{
					schemaPrefix = dbTable.Schema + ".";
				}
				else
				{
					schemaPrefix = string.Empty;
				}
				name = schemaPrefix + dbTable.TableName;
			}
			return ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, name, caseSensitive, false, tablesToSearch);
		}

		public static MetadataObject GetMetadataObjectFromName(MetadataContainer metadataContainer, string name, bool caseSensitive)
		{
			return ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, name, caseSensitive, false, TableSearchType.AllTables);
		}

		public static MetadataObject GetMetadataObjectFromName(MetadataContainer metadataContainer, string name, bool caseSensitive, bool matchWithoutSchemas)
		{
			return ActiveQueryBuilderHelper.GetMetadataObjectFromName(metadataContainer, name, caseSensitive, matchWithoutSchemas, TableSearchType.AllTables);
		}

		/// <summary>
		/// First pass: name comparison including the schema, among the chosen candidates. Second
		/// pass, only when matchWithoutSchemas is set: plain name equality. The first match in
		/// container order wins, and the candidate query is evaluated again for the second pass.
		/// </summary>
		internal static MetadataObject GetMetadataObjectFromName(MetadataContainer metadataContainer, string name, bool caseSensitive, bool matchWithoutSchemas, TableSearchType tablesToSearch)
		{
			MetadataObject result;
			IEnumerable<MetadataObject> collection;
			switch (tablesToSearch)
			{
			case TableSearchType.AllTables:
				collection = metadataContainer.GetAllChildMetadataObjects();
				break;
			case TableSearchType.OnlyRealTables:
				collection = from mdo in metadataContainer.GetAllChildMetadataObjects()
				where mdo.ExpressionAST == null
				select mdo;
				break;
			case TableSearchType.OnlyVirtualTables:
				collection = from mdo in metadataContainer.GetAllChildMetadataObjects()
				where mdo.ExpressionAST != null
				select mdo;
				break;
			default:
				throw new ArgumentException("TableSearchType not supported", "tablesToSearch");
			}
			using (IEnumerator<MetadataObject> enumerator = collection.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					MetadataObject current = enumerator.Current;
					if (ActiveQueryBuilderHelper.IsMetadataItemNameEqual(current, name, caseSensitive))
					{
						result = current;
						return result;
					}
				}
			}
			if (matchWithoutSchemas)
			{
				StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
				using (IEnumerator<MetadataObject> metadataObjectEnumerator = collection.GetEnumerator())
				{
					while (metadataObjectEnumerator.MoveNext())
					{
						MetadataObject metadataObject = metadataObjectEnumerator.Current;
						if (name.Equals(metadataObject.Name, ordinalComparison))
						{
							result = metadataObject;
							return result;
						}
					}
				}
			}
			result = null;
			return result;
		}

		/// <summary>
		/// Adds one entry per foreign key of the object, holding the referenced object and the key
		/// it came through.
		/// </summary>
		internal static SQLTableCollection GetRelatedTables(MetadataObject MetadataObject, bool caseSensitive)
		{
			SQLTableCollection sQLTableCollection = new SQLTableCollection(caseSensitive);
			using (IEnumerator<MetadataForeignKey> enumerator = MetadataObject.Items.ForeignKeys.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					MetadataForeignKey current = enumerator.Current;
					SQLTable item = default(SQLTable);
					item.MetadataTable = current.ReferencedObject;
					item.FromRelation = current;
					sQLTableCollection.Add(item);
				}
			}
			return sQLTableCollection;
		}

		/// <summary>
		/// Matches the alias, or the name in the query when the source has no alias, with case
		/// ignored; nested groups are searched recursively.
		/// </summary>
		private static DataSource GetDataSourceByAlias(DataSourceGroup dataSourceGroup, string alias)
		{
			DataSource result;
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(false);
			using (List<DataSourceBase>.Enumerator enumerator = dataSourceGroup.Items.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					DataSourceBase current = enumerator.Current;
					if (current is DataSource)
					{
						DataSource dataSource = (DataSource)current;
						if (!alias.Equals((!string.IsNullOrWhiteSpace(dataSource.Alias)) ? dataSource.Alias : dataSource.NameInQuery, ordinalComparison))
						{
							continue;
						}
						result = dataSource;
					}
					else
					{
						if (!(current is DataSourceGroup))
						{
							continue;
						}
						result = ActiveQueryBuilderHelper.GetDataSourceByAlias((DataSourceGroup)current, alias);
					}
					return result;
				}
			}
			result = null;
			return result;
		}

		/// <summary>
		/// Object sources match on qualified name, non-qualified name, or bound metadata. Derived
		/// queries are searched inside first; the query itself matches if its alias equals the
		/// item's name. Nested groups are searched recursively. The first match ends the search.
		/// </summary>
		public static DataSource GetDataSourceFromMetadataItem(DataSourceGroup dataSourceGroup, MetadataItem MetadataItem, bool caseSensitive)
		{
			if (dataSourceGroup == null)
			{
				throw new ArgumentNullException("dataSourceGroup");
			}
			if (MetadataItem == null)
			{
				throw new ArgumentNullException("MetadataItem");
			}
			DataSource result = null;
			int lastIndex = checked(dataSourceGroup.Count - 1);
			for (int i = 0; i <= lastIndex; i = checked(i + 1))
			{
				if (dataSourceGroup[i] is DataSourceObject)
				{
					if (ActiveQueryBuilderHelper.IsMetadataItemNameEqual(MetadataItem, ((DataSourceObject)dataSourceGroup[i]).DatabaseObject.QualifiedName, caseSensitive))
					{
						result = (DataSourceObject)dataSourceGroup[i];
					}
					else if (ActiveQueryBuilderHelper.IsMetadataItemNameEqual(MetadataItem, ((DataSourceObject)dataSourceGroup[i]).DatabaseObject.NonQualifiedNameNames, caseSensitive))
					{
						result = (DataSourceObject)dataSourceGroup[i];
					}
					else if (((DataSourceObject)dataSourceGroup[i]).DataSourceAST.MetadataObject != null && ((DataSourceObject)dataSourceGroup[i]).DataSourceAST.MetadataObject.Equals(MetadataItem))
					{
						result = (DataSourceObject)dataSourceGroup[i];
					}
					if (result != null)
					{
						break;
					}
				}
				else if (dataSourceGroup[i] is DataSourceQuery)
				{
					result = ActiveQueryBuilderHelper.GetDataSourceFromMetadataItem(((DataSourceQuery)dataSourceGroup[i]).Query.FirstSelect().FromClause, MetadataItem, caseSensitive);
					if (result == null && Operators.CompareString(((DataSource)((DataSourceQuery)dataSourceGroup[i])).Alias, MetadataItem.Name, false) == 0)
					{
						result = (DataSourceQuery)dataSourceGroup[i];
					}
					if (result != null)
					{
						break;
					}
				}
				else if (dataSourceGroup[i] is DataSourceGroup)
				{
					result = ActiveQueryBuilderHelper.GetDataSourceFromMetadataItem((DataSourceGroup)dataSourceGroup[i], MetadataItem, caseSensitive);
					if (result != null)
					{
						break;
					}
				}
			}
			return result;
		}

		/// <summary>
		/// The alias is compared with binary comparison. A derived query is itself a DataSource, so
		/// one whose alias matches is returned before its own FROM clause is searched.
		/// </summary>
		internal static DataSource GetDataSourceFromAlias(DataSourceGroup dataSourceGroup, string alias)
		{
			DataSource result = null;
			int lastIndex = checked(dataSourceGroup.Count - 1);
			for (int i = 0; i <= lastIndex; i = checked(i + 1))
			{
				if (dataSourceGroup[i] is DataSource && Operators.CompareString(((DataSource)dataSourceGroup[i]).Alias, alias, false) == 0)
				{
					result = (DataSource)dataSourceGroup[i];
					break;
				}
				if (dataSourceGroup[i] is DataSourceQuery)
				{
					result = ActiveQueryBuilderHelper.GetDataSourceFromAlias(((DataSourceQuery)dataSourceGroup[i]).Query.FirstSelect().FromClause, alias);
					if (result != null)
					{
						break;
					}
				}
				else if (dataSourceGroup[i] is DataSourceGroup)
				{
					result = ActiveQueryBuilderHelper.GetDataSourceFromAlias((DataSourceGroup)dataSourceGroup[i], alias);
					if (result != null)
					{
						break;
					}
				}
			}
			return result;
		}

		internal static DataSource GetFirstDataSource(UnionSubQuery usQuery)
		{
			if (usQuery == null) {
				throw new ArgumentNullException("usQuery");
			}
			return ActiveQueryBuilderHelper.GetFirstDataSource(usQuery, false);
		}

		internal static DataSource GetFirstDataSource(UnionSubQuery usQuery, bool recursive)
		{
			if (usQuery == null) {
				throw new ArgumentNullException("usQuery");
			}
			return ActiveQueryBuilderHelper.GetFirstDataSource(usQuery.FromClause, recursive);
		}

		/// <summary>
		/// Recursive mode looks only at the first item: a DataSource is returned, a group is
		/// searched in the same way, and any other kind falls back to the flat search. The flat
		/// search returns the first item that is a DataSource, or null.
		/// </summary>
		internal static DataSource GetFirstDataSource(DataSourceGroup dataSources, bool recursive)
		{
			if (dataSources == null) {
				throw new ArgumentNullException("dataSources");
			}
			DataSource result;
			if (recursive)
			{
				DataSourceBase dataSourceBase = dataSources.Items.FirstOrDefault<DataSourceBase>();
				if (dataSourceBase == null)
				{
					result = null;
				}
				else if (dataSourceBase is DataSource)
				{
					result = (DataSource)dataSourceBase;
				}
				else if (dataSourceBase is DataSourceGroup)
				{
					result = ActiveQueryBuilderHelper.GetFirstDataSource((DataSourceGroup)dataSourceBase, true);
				}
				else
				{
					result = ActiveQueryBuilderHelper.GetFirstDataSource(dataSources, false);
				}
			}
			else
			{
				result = (DataSource)(from item in dataSources.Items
				where item is DataSource
				select item).FirstOrDefault<DataSourceBase>();
			}
			return result;
		}

		/// <summary>
		/// Flow: placeholders in, parse, map prefetch item names to parameters, check for grouping,
		/// convert matching WHERE columns, read the SQL, placeholders back. Parameters with a blank
		/// PrefetchItem are ignored. Two with the same item name make Dictionary.Add throw
		/// ArgumentException.
		/// </summary>
		internal static string GetPrefetchQuery(string resultQueryText, IEnumerable<Parameter> parameters, Connection connection)
		{
			resultQueryText = ReplaceCurlyBrackets(resultQueryText, connection.DataProvider.ParameterPrefix);

			string result;
			lock (_queryBuilders)
			{
				QueryBuilder qb = GetQueryBuilder(connection);
				qb.SQL = resultQueryText;

				Dictionary<string, Parameter> prefetchMap;
				// The map's key comparison follows the syntax provider's identifier case rule, so
				// lookups agree with how the database treats names.
				if (connection.DataProvider.GetSyntaxProvider().IdentCaseSens != IdentifierCase.Insensitive)
				{
					prefetchMap = new Dictionary<string, Parameter>(StringComparer.Ordinal);
				}
				else
				{
					prefetchMap = new Dictionary<string, Parameter>(StringComparer.OrdinalIgnoreCase);
				}

				foreach (Parameter prefetchable in parameters)
				{
					if (!string.IsNullOrWhiteSpace(prefetchable.PrefetchItem))
					{
						string prefetchParameterName = prefetchable.PrefetchItem;

						// The same rewrite as ReplaceCurlyBrackets, so keys match the text of the
						// rewritten, parsed query.
						prefetchParameterName = prefetchParameterName.Replace("{", ActiveQueryBuilderHelper.openCurlyBracketReplacement);
						prefetchParameterName = prefetchParameterName.Replace("}", ActiveQueryBuilderHelper.closeCurlyBracketReplacement);
						prefetchParameterName = prefetchParameterName.Replace(connection.DataProvider.ParameterPrefix, ActiveQueryBuilderHelper.parameterPrefixReplacement);

						prefetchMap.Add(prefetchParameterName, prefetchable);
					}
				}

				if (prefetchMap.Count > 0)
				{
					UnionSubQuery firstSelect = qb.Query.FirstSelect();
					// With more than one FROM item, a bare field name could belong to several
					// tables, so matching by field name alone is turned off.
					bool isUserTableModified = firstSelect.FromClause.Count > 1;

					// Grouping is checked before any conversion, so every converted column gets
					// the same grouping flag.
					bool anyGrouping = false;
					for (int i = 0; i < firstSelect.QueryColumnList.Count; i++)
					{
						if (ActiveQueryBuilderHelper.QueryColumnListItemHasGrouping(firstSelect.QueryColumnList[i]))
						{
							anyGrouping = true;
							break;
						}
					}

					for (int i = firstSelect.QueryColumnList.Count - 1; i >= 0; i--)
					{
						QueryColumnListItem qcli = firstSelect.QueryColumnList[i];

						if ((qcli.Expression != null) && (qcli.ExpressionColumnAST != null))
						{
							if (qcli.ConditionType == ConditionType.Where)
							{
								// is the where referring to the entire expression?
								bool expressionMapContains = prefetchMap.ContainsKey(((AstNodeWithList)qcli.ExpressionColumnAST).Items[0].ToString());

								// is it referring to a field name, disregarding datasource?
								bool fieldNameMapContains = (!isUserTableModified && qcli.ExpressionField != null)
									? prefetchMap.ContainsKey(qcli.ExpressionField.Name)
									: false;

								if (expressionMapContains || fieldNameMapContains)
								{
									// An expression match takes priority over a field-name match
									// when both exist.
									Parameter prefetchParam = (expressionMapContains)
										? prefetchMap[((AstNodeWithList)qcli.ExpressionColumnAST).Items[0].ToString()]
										: prefetchMap[qcli.ExpressionField.Name];

									ActiveQueryBuilderHelper.ConvertQueryColumnListItemToPrefetchItem(qcli, prefetchParam, anyGrouping);
								}
							}
						}
					}
				}

				result = qb.SQL;
			}

			// Placeholders are restored after the lock is released; the string is already a local
			// copy.
			result = ActiveQueryBuilderHelper.ReAddCurlyBrackets(result, connection.DataProvider.ParameterPrefix);
			return result;
		}

		/// <summary>
		/// Finds the model relationships whose object names and field lists match those of the
		/// foreign key.
		/// </summary>
		public static IList<Relationship> GetRelationshipsFromMetadataRelation(MetadataForeignKey fromRelation, DBModel dbModel, bool caseSensitive)
		{
			if (fromRelation == null) {
				throw new ArgumentNullException("fromRelation");
			}
			if (dbModel == null) {
				throw new ArgumentNullException("dbModel");
			}
			return dbModel.Relationships.GetRelationships(fromRelation.Object.Name, fromRelation.Fields, fromRelation.ReferencedObject.Name, fromRelation.ReferencedFields, caseSensitive);
		}

		/// <summary>
		/// Starts from the tables linked by foreign key and removes those already in the query.
		/// When the provider's load mode is None, it also drops tables missing from the
		/// connection's model. Then it adds the tables joined from this table's data source.
		/// </summary>
		internal static IEnumerable<SQLTable> GetRelatedAndJoinedTables(QueryBuilderContext queryBuilderContext, SQLTable tableDef)
		{
			SQLTableCollection sQLTableCollection = ActiveQueryBuilderHelper.GetRelatedTables(tableDef.MetadataTable, queryBuilderContext.CaseSensitive);
			using (IEnumerator<MetadataItem> enumerator = ActiveQueryBuilderHelper.GetMetadataObjectsFromDataSourceObjects(queryBuilderContext.QueryBuilder, queryBuilderContext.CaseSensitive).GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					MetadataItem current = enumerator.Current;
					if (sQLTableCollection.Contains(current.NameFull))
					{
						sQLTableCollection.Remove(sQLTableCollection[current.NameFull]);
					}
				}
			}
			if (queryBuilderContext.Connection.DataProvider.ModelLoadMode == ModelLoadMode.None)
			{
				// Walks backward so that RemoveAt does not shift items that have not been visited
				// yet.
				for (int i = checked(sQLTableCollection.Count - 1); i >= 0; i = checked(i + -1))
				{
					DBTable dBTable = queryBuilderContext.Connection.GetDBModel().DBTables[sQLTableCollection[i].MetadataTable.NameFull, queryBuilderContext.Connection.TableNameComparer];
					if (dBTable == null)
					{
						sQLTableCollection.RemoveAt(i);
					}
				}
			}
			using (IEnumerator<SQLTable> joinedTableEnumerator = ActiveQueryBuilderHelper.GetJoinedTables(queryBuilderContext.QueryBuilder.MetadataContainer, queryBuilderContext.QueryBuilder.Query.FirstSelect().FromClause, tableDef.DataSource, queryBuilderContext.CaseSensitive).GetEnumerator())
			{
				while (joinedTableEnumerator.MoveNext())
				{
					SQLTable joinedTable = joinedTableEnumerator.Current;
					sQLTableCollection.Add(joinedTable);
				}
			}
			return sQLTableCollection;
		}

		/// <summary>
		/// Clones each name part into a new column. A single-part name gets the table's
		/// server-qualified name appended, so the column is tied to that table.
		/// </summary>
		private static SQLExpressionColumn GetSQLExpressionColumnFromName(SQLQualifiedName name, DataSourceObject table)
		{
			SQLExpressionColumn sQLExpressionColumn = new SQLExpressionColumn(name.SQLContext);
			sQLExpressionColumn.Column = new SQLObjectColumn(name.SQLContext);
			using (List<AstNode>.Enumerator enumerator = name.Items.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					AstNode current = enumerator.Current;
					sQLExpressionColumn.Column.Items.Add(current.Clone(name.SQLContext));
				}
			}
			if (sQLExpressionColumn.Column.Count == 1)
			{
				sQLExpressionColumn.Column.Add(new AstToken(table.SQLContext, table.DatabaseObject.QualifiedNameForServer));
			}
			return sQLExpressionColumn;
		}

		/// <summary>
		/// Binds the field by name and adds its identifier, then either clones every part of the
		/// table's object name (when there is no alias) or the alias. AddJoin uses this for each
		/// pair in a multi-column join.
		/// </summary>
		private static SQLExpressionColumn GetSQLExpressionColumnFromName(string name, BaseSQLContext sqlContext, DataSourceObject table)
		{
			SQLExpressionColumn sQLExpressionColumn = new SQLExpressionColumn(sqlContext);
			sQLExpressionColumn.Column = new SQLObjectColumn(sqlContext);
			sQLExpressionColumn.Column.MetadataField = table.MetadataObject.Items.GetFieldByName(name);
			sQLExpressionColumn.Column.Items.Add(new AstTokenIdentifier(sqlContext, name));
			if (string.IsNullOrEmpty(table.Alias))
			{
				using (List<AstNode>.Enumerator enumerator = table.DatabaseObject.Items.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						AstNode current = enumerator.Current;
						sQLExpressionColumn.Column.Items.Add(current.Clone(sqlContext));
					}
				}
			}
			else
			{
				sQLExpressionColumn.Column.Items.Add(table.AliasAST.Alias.Clone(sqlContext));
			}
			return sQLExpressionColumn;
		}

		/// <summary>
		/// True only when there are output columns and either a database object is used or a column
		/// of the first select is selected. So "select 1" counts only if one of its columns is
		/// marked selected.
		/// </summary>
		public static bool HasSelect(QueryBuilder qb)
		{
			bool result;
			if (qb.QueryStatistics.OutputColumns.Count > 0)
			{
				if (qb.QueryStatistics.UsedDatabaseObjects.Count > 0)
				{
					result = true;
				}
				else
				{
					int lastIndex = checked(qb.Query.FirstSelect().QueryColumnList.Count - 1);
					for (int i = 0; i <= lastIndex; i = checked(i + 1))
					{
						if (qb.Query.FirstSelect().QueryColumnList[i].Select)
						{
							result = true;
							return result;
						}
					}
					result = false;
				}
			}
			else
			{
				result = false;
			}
			return result;
		}

		public static string SetSQLToLastValidSelectStatement(QueryBuilder qb, string sql)
		{
			return ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(qb, sql, false);
		}

		/// <summary>
		/// Null SQL clears the builder. A cache hit restores the stored text and prefix. Otherwise
		/// the whole script is tried first, and then it is parsed line by line from the bottom. A
		/// parse error on the whole script is swallowed, because the line-by-line pass can still
		/// find a select.
		/// </summary>
		public static string SetSQLToLastValidSelectStatement(QueryBuilder qb, string sql, bool throwIfNotSet)
		{
			if (qb == null) {
				throw new ArgumentNullException("qb");
			}
			string result;
			if (sql == null) {
				qb.SQL = null;
				result = null;
			} else {
				IDictionary<string, Tuple<string, string>> cache;
				// The cache is per builder object, so each connection's builder has its own
				// entries.
				if (ActiveQueryBuilderHelper.lastValidSelectStatementCache.ContainsKey(qb)) {
					cache = ActiveQueryBuilderHelper.lastValidSelectStatementCache[qb];
				} else {
					cache = new Dictionary<string, Tuple<string, string>>();
					ActiveQueryBuilderHelper.lastValidSelectStatementCache.Add(qb, cache);
				}
				if (cache.ContainsKey(sql)) {
					Tuple<string, string> tuple = cache[sql];
					qb.SQL = tuple.Item1;
					result = tuple.Item2;
				} else {
					bool wholeHasSelect = false;
					try {
						// Binary comparison; the SQL is set, and so parsed, only when the text
						// differs from what the builder holds.
						if (Operators.CompareString(qb.SQL, sql, false) != 0) {
							qb.SQL = sql;
						}
						if (ActiveQueryBuilderHelper.HasSelect(qb)) {
							wholeHasSelect = true;
						}
					} catch (SQLParsingException ex) {
						ProjectData.SetProjectError(ex);
						ProjectData.ClearProjectError();
					}
					string prefix = string.Empty;
					if (!wholeHasSelect) {
						// The statement did not parse as a whole with a select, so it is split
						// into lines on the last character of Environment.NewLine, which is the
						// line feed on Windows. The loop then grows a suffix from the bottom
						// upward. Take five lines where only lines 4 and 5 form a select. The
						// suffix "4,5" is the first to report a select, so qb.SQL keeps it. Lines
						// 1 to 3 are then gathered in prefix, in their original order, and returned
						// as the prefix.
						string[] lines = sql.Split(System.Environment.NewLine[checked(System.Environment.NewLine.Length - 1)]);
						string suffix = string.Empty;
						bool selectFound = false;
						// The builder starts empty, so a suffix that fails to parse leaves no text
						// from before.
						qb.SQL = string.Empty;
						prefix = string.Empty;
						SQLParsingException lastParseError = null;
						// The walk runs from the last line backward, so the select found is the
						// last valid one in the script. Once selectFound is set, qb.SQL stops changing
						// and every earlier line goes into the returned prefix instead.
						for (int i = checked(lines.Length - 1); i >= 0; i = checked(i + -1)) {
							suffix = lines[i] + System.Environment.NewLine + suffix;
							try {
								// Blank suffixes are not parsed. After a select is found, each
								// further non-blank step puts the earlier line at the front of the
								// prefix.
								if (!string.IsNullOrWhiteSpace(suffix)) {
									if (!selectFound) {
										qb.SQL = suffix;
										selectFound = ActiveQueryBuilderHelper.HasSelect(qb);
									} else {
										prefix = lines[i] + System.Environment.NewLine + prefix;
									}
								}
							} catch (SQLParsingException ex) {
								ProjectData.SetProjectError(ex);
								lastParseError = ex;
								ProjectData.ClearProjectError();
							}
						}
						// No select anywhere: the whole input becomes the prefix and the builder
						// is left empty.
						if (!selectFound) {
							prefix = sql;
							qb.SQL = string.Empty;
						}
						// Throws only when nothing was loaded, some suffix failed to parse, and
						// the caller asked for it.
						if (string.IsNullOrWhiteSpace(qb.SQL) && lastParseError != null && throwIfNotSet) {
							throw lastParseError;
						}
					}
					// The result is cached only when the loaded text occurs within the input.
					if (sql.Contains(qb.SQL)) {
						cache[sql] = new Tuple<string, string>(qb.SQL, prefix);
					}
					result = prefix;
				}
			}
			return result;
		}

		/// <summary>
		/// Clears selected columns only when new fields are given; always clears sorting,
		/// model-backed or not; then adds sorts, selects and filters.
		/// </summary>
		internal static void SetFields(QueryBuilder qb, Connection con, IEnumerable<QueryItem> fields, IEnumerable<QueryItem> sortDefinitions, IEnumerable<QueryItem> filterDefinitions)
		{
			if (qb == null) {
				throw new ArgumentNullException("qb");
			}
			if (fields == null) {
				throw new ArgumentNullException("fields");
			}
			if (sortDefinitions == null) {
				throw new ArgumentNullException("sortDefinitions");
			}
			UnionSubQuery unionSubQuery = qb.Query.FirstSelect();
			if (fields.Count<QueryItem>() > 0) {
				ActiveQueryBuilderHelper.ClearSelect(qb, unionSubQuery, false);
			}
			ActiveQueryBuilderHelper.ClearOrderBy(qb, unionSubQuery, false);
			ActiveQueryBuilderHelper.AddFields(qb, con, fields, sortDefinitions, filterDefinitions);
		}

		public static string SetFields(string sql, Connection con, IEnumerable<QueryItem> itemDefinitions, IEnumerable<QueryItem> sortDefinitions)
		{
			return ActiveQueryBuilderHelper.SetFields(sql, con, itemDefinitions, sortDefinitions, QueryTransformerSelectMode.Normal, null);
		}

		public static string SetFields(string sql, Connection con, IEnumerable<QueryItem> itemDefinitions, IEnumerable<QueryItem> sortDefinitions, QueryTransformerSelectMode selectMode)
		{
			return ActiveQueryBuilderHelper.SetFields(sql, con, itemDefinitions, sortDefinitions, selectMode, null);
		}

		/// <summary>
		/// In any select mode other than Normal, the builder's SQL is replaced by the transformer's
		/// output before fields are set. Fields are set only when the query has text and exactly
		/// one entry. The result is formatted with virtual objects expanded.
		/// </summary>
		public static string SetFields(string sql, Connection con, IEnumerable<QueryItem> itemDefinitions, IEnumerable<QueryItem> sortDefinitions, QueryTransformerSelectMode selectMode, IEnumerable<QueryItem> filterDefinitions)
		{
			string result;
			lock (_queryBuilders)
			{
				QueryBuilder queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(con);
				string prefix = ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, sql);
				if (selectMode != QueryTransformerSelectMode.Normal)
				{
					QueryTransformer queryTransformer = new QueryTransformer();
					queryTransformer.QueryBuilder = queryBuilder;
					queryTransformer.SelectMode = selectMode;
					queryBuilder.SQL = queryTransformer.Sql;
				}
				if (!string.IsNullOrWhiteSpace(queryBuilder.SQL) && queryBuilder.Query.Count == 1)
				{
					ActiveQueryBuilderHelper.SetFields(queryBuilder, con, itemDefinitions, sortDefinitions, filterDefinitions);
				}
				result = prefix + ActiveQueryBuilderHelper.TidySQL(queryBuilder, true);
			}
			return result;
		}

		/// <summary>
		/// Resolves each table on the item's path in turn. The first must already be in the query;
		/// later tables that are missing are joined from the table before them. After the first, a
		/// table with an alias needs an exact alias match. Any failure marks the item invalid and
		/// stops; a valid item gets its column on the last table.
		/// </summary>
		private static void AddField(QueryBuilderContext qbContext, QueryItem queryItem, QueryColumnListItemType QueryColumnListItemType)
		{
			if (qbContext == null) {
				throw new ArgumentNullException("qbContext");
			}
			if (queryItem == null) {
				throw new ArgumentNullException("queryItem");
			}
			if (qbContext.Connection == null) {
				throw new ArgumentException("qbContext.Connection is null");
			}
			if (qbContext.FirstSelect == null) {
				throw new ArgumentException("qbContext.FirstSelect is null");
			}
			SQLTable controlOwner = default(SQLTable);
			DBModel dbModel = qbContext.Connection.GetDBModel();
			SQLTable tableDefintionFromDbTable = default(SQLTable);
			int pathIndex = 0;
			foreach (IDBTable current in queryItem.Path)
			{
				bool exactMatch = pathIndex > 0 && !string.IsNullOrWhiteSpace(current.Alias);
				tableDefintionFromDbTable = ActiveQueryBuilderHelper.GetTableDefintionFromDbTable(qbContext, current, exactMatch);
				if (tableDefintionFromDbTable.DataSource == null)
				{
					if (controlOwner.MetadataTable == null)
					{
						// Marking the item invalid lowers the count that AddFields expects,
						// instead of raising an error here.
						queryItem.IsValid = false;
						break;
					}
					tableDefintionFromDbTable.Alias = current.Alias;
					if (tableDefintionFromDbTable.MetadataTable == null)
					{
						queryItem.IsValid = false;
						break;
					}
					try
					{
						tableDefintionFromDbTable = ActiveQueryBuilderHelper.AddJoinedTable(qbContext, dbModel, controlOwner, tableDefintionFromDbTable);
					}
					catch (InsightException ex)
					{
						ProjectData.SetProjectError(ex);
						queryItem.IsValid = false;
						ProjectData.ClearProjectError();
						break;
					}
				}
				controlOwner = tableDefintionFromDbTable;
				pathIndex = checked(pathIndex + 1);
			}
			if (queryItem.IsValid)
			{
				ActiveQueryBuilderHelper.AddField(qbContext, queryItem, QueryColumnListItemType, tableDefintionFromDbTable);
			}
		}

		/// <summary>
		/// Strips the table qualifier, then looks the field up by name, with a second
		/// GetFieldByName call if the first finds nothing. With no field, the name is added as an
		/// expression, with an alias only when it differs. A plain field is added through its data
		/// source, and a computed field through its expression.
		/// </summary>
		private static void AddField(QueryBuilderContext qbContext, QueryItem queryItem, QueryColumnListItemType QueryColumnListItemType, SQLTable tableDef)
		{
			string name = queryItem.Column.Name;
			if (tableDef.MetadataTable != null)
			{
				name = ActiveQueryBuilderHelper.DeQualifyFieldName(name, tableDef.MetadataTable, qbContext.CaseSensitive);
			}
			MetadataField metadataField = null;
			if (tableDef.MetadataTable != null)
			{
				MetadataField metadataField2 = tableDef.MetadataTable.Items.GetFieldByName(name);
				if (metadataField2 == null)
				{
					metadataField2 = tableDef.MetadataTable.Items.GetFieldByName(name, false);
				}
				metadataField = metadataField2;
			}
			string sort = string.Empty;
			if (QueryColumnListItemType == QueryColumnListItemType.Sort)
			{
				sort = ((SortItem)queryItem).Sort;
			}
			string filterType = string.Empty;
			if (QueryColumnListItemType == QueryColumnListItemType.Where)
			{
				filterType = ((FilterItem)queryItem).FilterOperation;
			}
			string aggregate = string.Empty;
			if (QueryColumnListItemType == QueryColumnListItemType.Select && queryItem is SelectItem)
			{
				aggregate = ((SelectItem)queryItem).DBAggregate;
			}
			// When the select already has GROUP BY and no aggregate is set, "GROUP BY" becomes the
			// aggregate text; SetQueryColumnListItemProperties applies it only for Select.
			if (string.IsNullOrEmpty(aggregate) && !string.IsNullOrEmpty(qbContext.FirstSelect.GroupByClauseString))
			{
				aggregate = "GROUP BY";
			}
			if (metadataField == null)
			{
				string alias = null;
				if (Operators.CompareString(queryItem.ColumnAlias, name, false) != 0)
				{
					alias = queryItem.ColumnAlias;
				}
				ActiveQueryBuilderHelper.AddExpression(qbContext, tableDef.DataSource, name, alias, QueryColumnListItemType, sort, filterType, aggregate, qbContext.CaseSensitive);
				return;
			}
			if (string.IsNullOrWhiteSpace(metadataField.Expression))
			{
				ActiveQueryBuilderHelper.AddField(qbContext, tableDef.DataSource, metadataField, queryItem.ColumnAlias, QueryColumnListItemType, sort, filterType, aggregate, qbContext.CaseSensitive);
				return;
			}
			ActiveQueryBuilderHelper.AddExpression(qbContext, metadataField, queryItem.ColumnAlias, QueryColumnListItemType, sort, filterType, aggregate, qbContext.CaseSensitive);
		}

		/// <summary>
		/// Items that are skipped or are functions are not added.
		/// </summary>
		private static void AddFields(QueryBuilder qb, Connection con, IEnumerable<QueryItem> itemDefinitions, QueryColumnListItemType QueryColumnListItemType)
		{
			QueryBuilderContext qbContext = new QueryBuilderContext(con, qb);
			using (IEnumerator<QueryItem> enumerator = itemDefinitions.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					QueryItem current = enumerator.Current;
					if (!current.IsSkipped && !current.IsFunction)
					{
						ActiveQueryBuilderHelper.AddField(qbContext, current, QueryColumnListItemType);
					}
				}
			}
		}

		/// <summary>
		/// Order: qualify existing columns, then sorts, selects and filters. Afterwards there must
		/// be at least as many selected columns as valid, unskipped, non-function items. For
		/// example, 5 items with 1 skipped and 1 invalid need at least 3 selected columns; columns
		/// already selected count too.
		/// </summary>
		public static void AddFields(QueryBuilder queryBuilder, Connection con, IEnumerable<QueryItem> itemDefinitions, IEnumerable<QueryItem> sortDefinitions, IEnumerable<QueryItem> filterDefinitions)
		{
            if (queryBuilder == null || itemDefinitions == null ||sortDefinitions == null)
                throw new System.ArgumentNullException();
			ActiveQueryBuilderHelper.FullyQualifyQueryColumnList(queryBuilder.Query.FirstSelect().QueryColumnList.Items, queryBuilder.Query.FirstSelect().FromClause, queryBuilder.MetadataContainer);
			ActiveQueryBuilderHelper.AddFields(queryBuilder, con, sortDefinitions, QueryColumnListItemType.Sort);
			ActiveQueryBuilderHelper.AddFields(queryBuilder, con, itemDefinitions, QueryColumnListItemType.Select);
			if (filterDefinitions != null)
			{
				ActiveQueryBuilderHelper.AddFields(queryBuilder, con, filterDefinitions, QueryColumnListItemType.Where);
			}
			int expectedSelectCount = itemDefinitions.Count((QueryItem item) => item.IsValid && !item.IsSkipped && !item.IsFunction);
			if (!queryBuilder.Query.FirstSelect().QueryColumnList.Items.Where((QueryColumnListItem item) => item.Select).HasAtLeast(expectedSelectCount))
				throw new InsightException("Error setting select items for query: not all select items could be set.");
		}

		/// <summary>
		/// Finds the relationship whose display name matches the alias without its numeric suffix.
		/// A related table is then chosen by alias, by metadata (preferring a foreign key that fits
		/// the relationship), or through the model. If none is found and the relationship is absent
		/// or starts at fromTable, a source already in the query is used; otherwise a join is
		/// added. The method throws unless both a data source and metadata result.
		/// </summary>
		private static SQLTable AddJoinedTable(QueryBuilderContext qbContext, DBModel model, SQLTable fromTable, SQLTable toTable)
		{
			if (qbContext == null) {
				throw new ArgumentNullException("qbContext");
			}
			if (model == null) {
				throw new ArgumentNullException("model");
			}
			if (fromTable.MetadataTable == null) {
				throw new ArgumentException("fromTable.MetadataTable is null");
			}
			bool caseSensitive = qbContext.CaseSensitive;
			SQLTable result;
			SQLTableCollection sQLTableCollection = ActiveQueryBuilderHelper.GetRelatedTables(fromTable.MetadataTable, caseSensitive);
			SQLTable sQLTable = default(SQLTable);
			Relationship relationship = null;
			// "Customer 2" matches " 2", so aliasBase is "Customer". "Customer" has no match, and
			// aliasBase stays "Customer".
			string pattern = "\\s\\d+$";
			string alias = toTable.Alias;
			Match match = Regex.Match(alias, pattern);
			string aliasBase = alias.Substring(0, checked(alias.Length - match.Length));
			IEnumerable<IRelationship> relationshipsForTable = model.DBTables[fromTable.MetadataTable.SchemaName(), fromTable.MetadataTable.ShortName(), caseSensitive].GetRelationships();
			using (IEnumerator<IRelationship> enumerator = relationshipsForTable.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					Relationship relation = (Relationship)enumerator.Current;
					if (Operators.CompareString(relation.GetDisplayName(true), aliasBase, false) == 0)
					{
						relationship = relation;
						break;
					}
				}
			}
			if (sQLTableCollection.Contains(alias))
			{
				sQLTable = sQLTableCollection[alias];
			}
			else if (sQLTableCollection.Contains(toTable.MetadataTable))
			{
				IEnumerable<SQLTable> enumerable = from t in sQLTableCollection
				where t.MetadataTable.Equals(toTable.MetadataTable) && (relationship == null || relationship.FromDBColumns.ItemNames.Contains(t.FromRelation.Fields))
				select t;
				if (enumerable.Any<SQLTable>())
				{
					sQLTable = enumerable.First<SQLTable>();
				}
				else
				{
					sQLTable = sQLTableCollection[toTable.MetadataTable];
				}
			}
			else if (relationship != null && Operators.CompareString(relationship.FromObjectName, fromTable.MetadataTable.ShortName(), false) == 0)
			{
				using (IEnumerator<SQLTable> tableEnumerator = sQLTableCollection.GetEnumerator())
				{
					while (tableEnumerator.MoveNext())
					{
						SQLTable current = tableEnumerator.Current;
						// No break, so the last related table whose foreign key maps to the
						// relationship wins.
						if (ActiveQueryBuilderHelper.GetRelationshipsFromMetadataRelation(current.FromRelation, model, caseSensitive).Contains(relationship))
						{
							sQLTable = current;
						}
					}
				}
			}
			if (sQLTable.MetadataTable == null && (relationship == null || Operators.CompareString(relationship.FromObjectName, fromTable.MetadataTable.ShortName(), false) == 0))
			{
				sQLTable.DataSource = ActiveQueryBuilderHelper.GetDataSourceFromMetadataItem(qbContext.FirstSelect.FromClause, toTable.MetadataTable, caseSensitive);
				sQLTable.MetadataTable = toTable.MetadataTable;
			}
			else
			{
				if (sQLTable.MetadataTable == null)
				{
					throw new InsightException(string.Format("Unable to join from table {0} to table {1}", fromTable.MetadataTable.ShortName(), alias));
				}
				string fromAlias;
				try
				{
					// When the alias had no numeric suffix, the join takes the relationship's
					// display name as its alias.
					if (relationship != null && Operators.CompareString(aliasBase, alias, false) == 0)
					{
						alias = relationship.GetDisplayName(true);
					}
					fromAlias = fromTable.Alias;
					if (fromAlias == null)
					{
						fromAlias = "";
					}
					// The join is added between BeginUpdate and EndUpdate, and EndUpdate runs in
					// finally even if AddJoin throws.
					qbContext.QueryBuilder.BeginUpdate();
					sQLTable.DataSource = ActiveQueryBuilderHelper.AddJoin(qbContext.FirstSelect, fromTable, sQLTable, fromAlias, alias, caseSensitive);
					if (sQLTable.MetadataTable == null)
					{
						sQLTable.MetadataTable = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSource(sQLTable.DataSource, qbContext);
					}
				}
				finally
				{
					qbContext.QueryBuilder.EndUpdate();
				}
			}
			if (sQLTable.MetadataTable != null && sQLTable.DataSource != null)
			{
				result = sQLTable;
			}
			else
			{
				throw new InsightException(string.Format("Unable to join from table {0} to table {1}", fromTable.MetadataTable.ShortName(), alias));
			}
			return result;
		}

		/// <summary>
		/// Adds the target table with its alias, then finds the source table: either the given one,
		/// or a FROM object whose name matches the foreign key's owner and whose alias equals
		/// fromAlias. The link uses the first field pair, with the left side required. With two or
		/// more fields, the link expression is replaced by an AND of one equality per pair, up to
		/// the shorter list.
		/// </summary>
		internal static DataSourceObject AddJoin(UnionSubQuery usQuery, SQLTable fromTable, SQLTable toTable, string fromAlias, string toAlias, bool caseSensitive)
		{
			if (usQuery == null) {
				throw new ArgumentNullException("usQuery");
			}
			if (toTable.MetadataTable == null) {
				throw new ArgumentException("Cannot add join: MetaTableDefinition has no MetadataTable", "tableDef");
			}
			if (toTable.FromRelation == null) {
				throw new ArgumentException("Cannot add join: MetaTableDefinition has no FromRelation", "tableDef");
			}
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			DataSourceObject dataSourceObject = (DataSourceObject)usQuery.AddObject(toTable.MetadataTable);
			if (!string.IsNullOrWhiteSpace(toAlias)) {
				((DataSource)dataSourceObject).Alias = toAlias;
			}
			DataSourceObject fromDataSource = fromTable.DataSource as DataSourceObject;
			if (fromDataSource == null) {
				int lastIndex = checked(usQuery.FromClause.Count - 1);
				for (int i = 0; i <= lastIndex; i = checked(i + 1)) {
					// Every FROM item is cast to DataSource during this search.
					DataSource dataSource = (DataSource)usQuery.FromClause[i];
					if (dataSource is DataSourceObject) {
						DataSourceObject candidate = (DataSourceObject)dataSource;
						if (toTable.FromRelation.Object.Name.EndsWith(candidate.DatabaseObject.QualifiedName, ordinalComparison) || (dataSource.MetadataObject != null && toTable.FromRelation.Object.Name.Equals(dataSource.MetadataObject.NameFull, ordinalComparison))) {
							if (((DataSource)candidate).Alias.Equals(fromAlias)) {
								fromDataSource = candidate;
								break;
							}
						}
					}
				}
			}
			if (fromDataSource == null) {
				throw new ArgumentException("Cannot add join to query as no tables in the from clause can join to " + toTable.MetadataTable.Name, "usQuery");
			}
			Link link = usQuery.AddLink(fromDataSource, toTable.FromRelation.Fields.First<string>(), dataSourceObject, toTable.FromRelation.ReferencedFields.First<string>());
			link.LeftType = LinkSideType.Required;
			// With Fields (A, B) and ReferencedFields (X, Y), the condition becomes "from.A = to.X
			// AND from.B = to.Y", replacing the single-pair condition that AddLink set.
			if (toTable.FromRelation.Fields.HasAtLeast(2)) {
				SQLExpressionAnd sQLExpressionAnd = new SQLExpressionAnd(link.SQLContext);
				int lastFieldIndex = checked(Math.Min(toTable.FromRelation.Fields.Count, toTable.FromRelation.ReferencedFields.Count) - 1);
				for (int j = 0; j <= lastFieldIndex; j = checked(j + 1)) {
					SQLExpressionOperatorBinary sQLExpressionOperatorBinary = new SQLExpressionOperatorBinary(link.SQLContext, "=");
					sQLExpressionOperatorBinary.LExpression = ActiveQueryBuilderHelper.GetSQLExpressionColumnFromName(toTable.FromRelation.Fields[j], link.SQLContext, fromDataSource);
					sQLExpressionOperatorBinary.RExpression = ActiveQueryBuilderHelper.GetSQLExpressionColumnFromName(toTable.FromRelation.ReferencedFields[j], link.SQLContext, dataSourceObject);
					sQLExpressionAnd.Add(sQLExpressionOperatorBinary);
				}
				link.LinkExpression = sQLExpressionAnd;
			}
			return dataSourceObject;
		}

		/// <summary>
		/// Reuses a matching column. For a filter, the column's first condition must also start
		/// with the filter operation and end with the alias, or a new column is added. Before
		/// adding a select or sort column, a GROUP BY column for the same field is removed;
		/// List.Remove of null simply returns false.
		/// </summary>
		private static void AddField(QueryBuilderContext qbContext, DataSource dataSource, MetadataField field, string alias, QueryColumnListItemType type, string sort, string FilterType, string aggregate, bool caseSensitive)
		{
			UnionSubQuery firstSelect = qbContext.FirstSelect;
			QueryColumnListItem queryColumnListItem = ActiveQueryBuilderHelper.GetQueryColumnListItem(field, dataSource, firstSelect, type, caseSensitive, alias);
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			if (queryColumnListItem == null || (!string.IsNullOrWhiteSpace(FilterType) && (!queryColumnListItem.ConditionStrings[0].StartsWith(FilterType) || !queryColumnListItem.ConditionStrings[0].EndsWith(alias, ordinalComparison))))
			{
				if (type == QueryColumnListItemType.Select || type == QueryColumnListItemType.Sort)
				{
					QueryColumnListItem queryColumnListItem2 = ActiveQueryBuilderHelper.GetQueryColumnListItem(field, dataSource, firstSelect, QueryColumnListItemType.GroupBy, caseSensitive, alias);
					firstSelect.QueryColumnList.Items.Remove(queryColumnListItem2);
				}
				queryColumnListItem = firstSelect.QueryColumnList.AddField(dataSource, field.Name);
			}
			ActiveQueryBuilderHelper.SetQueryColumnListItemProperties(qbContext, queryColumnListItem, alias, type, sort, FilterType, aggregate);
		}

		private static void AddExpression(QueryBuilderContext qbContext, string expression, string alias, QueryColumnListItemType type, bool caseSensitive)
		{
			ActiveQueryBuilderHelper.AddExpression(qbContext, null, expression, alias, type, null, null, null, caseSensitive);
		}

		/// <summary>
		/// Computed fields are looked up without a data source and added by their expression text
		/// when no matching column exists.
		/// </summary>
		private static void AddExpression(QueryBuilderContext qbContext, MetadataField field, string alias, QueryColumnListItemType type, string sort, string FilterType, string aggregate, bool caseSensitive)
		{
			UnionSubQuery firstSelect = qbContext.FirstSelect;
			QueryColumnListItem queryColumnListItem = ActiveQueryBuilderHelper.GetQueryColumnListItem(field, null, firstSelect, type, caseSensitive, alias);
			if (queryColumnListItem == null)
			{
				queryColumnListItem = firstSelect.QueryColumnList.AddExpression(field.Expression);
			}
			ActiveQueryBuilderHelper.SetQueryColumnListItemProperties(qbContext, queryColumnListItem, alias, type, sort, FilterType, aggregate);
		}

		/// <summary>
		/// Matches a column by equal text, by "source.expression" text, or by bound field name. A
		/// match is moved to the end of the column list; otherwise a new expression column is
		/// appended there.
		/// </summary>
		private static void AddExpression(QueryBuilderContext qbContext, DataSource dataSource, string expression, string alias, QueryColumnListItemType type, string sort, string FilterType, string aggregate, bool caseSensitive)
		{
			StringComparison ordinalComparison = StringHelper.GetOrdinalComparison(caseSensitive);
			QueryColumnListItem queryColumnListItem = null;
			UnionSubQuery firstSelect = qbContext.FirstSelect;
			using (List<QueryColumnListItem>.Enumerator enumerator = firstSelect.QueryColumnList.Items.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					QueryColumnListItem current = enumerator.Current;
					if (current.ExpressionString.Equals(expression, ordinalComparison) || (dataSource != null && current.ExpressionString.Equals(dataSource.DataSourceName + "." + expression, ordinalComparison)) || (current.ExpressionField != null && current.ExpressionField.Name.Equals(expression, ordinalComparison)))
					{
						queryColumnListItem = current;
						break;
					}
				}
			}
			if (queryColumnListItem == null) {
				queryColumnListItem = firstSelect.QueryColumnList.AddExpression(expression);
			} else {
				firstSelect.QueryColumnList.Items.Remove(queryColumnListItem);
				firstSelect.QueryColumnList.Items.Add(queryColumnListItem);
			}
			ActiveQueryBuilderHelper.SetQueryColumnListItemProperties(qbContext, queryColumnListItem, alias, type, sort, FilterType, aggregate);
		}

		/// <summary>
		/// Looks for the field in any role. Passing an empty alias means that only columns without
		/// an alias are found.
		/// </summary>
		private static bool ContainsField(MetadataField field, DataSource dataSource, UnionSubQuery usQuery, bool caseSensitive)
		{
			return ActiveQueryBuilderHelper.GetQueryColumnListItem(field, dataSource, usQuery, QueryColumnListItemType.NotSpecified, caseSensitive, string.Empty) != null;
		}

		private static void RemoveField(UnionSubQuery usQuery, DataSource dataSource, MetadataItem MetadataTable, string fieldName)
		{
			// Removes columns by the field's name as stored in the metadata, not by the text that
			// was passed in.
			usQuery.QueryColumnList.RemoveFields(dataSource, MetadataTable.Items.GetFieldByName(fieldName).Name);
		}
	}
}
