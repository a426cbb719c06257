// Stand-in for the ActiveQueryBuilder component (ActiveDatabaseSoftware.ActiveQueryBuilder):
// the query model a QueryBuilder holds for its SQL text — union parts, the column grid
// (select, criteria, grouping, sorting), the FROM sources and their join links — and the
// statistics read from it. Written from its callers in 009 (ActiveQueryBuilderHelper, DBModel,
// CriteriaItemManager) and 010/015.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	public enum ItemSortType
	{
		NotSorted = 0,
		None = NotSorted,
		Asc = 1,
		Ascending = Asc,
		Desc = 2,
		Descending = Desc
	}

	/// <summary>Which part of a column row is meant: its selection, sorting, criteria or grouping.</summary>
	public enum QueryColumnListItemType
	{
		NotSpecified = 0,
		Select = 1,
		Sort = 2,
		Where = 3,
		GroupBy = 4,
		Having = 5
	}

	public enum ConditionType
	{
		NoCondition = 0,
		Where = 1,
		Having = 2
	}

	/// <summary>Inner: only matching rows of this side; Required: every row of this side is kept (outer join).</summary>
	public enum LinkSideType
	{
		Inner = 0,
		Required = 1
	}

	public enum LinkCardinality
	{
		Unknown = 0,
		One = 1,
		Many = 2
	}

	/// <summary>Base of everything in a query model.</summary>
	public abstract class QueryElement
	{
		internal QueryElement(QueryBuilder queryBuilder)
		{
			QueryBuilder = queryBuilder;
		}

		public QueryBuilder QueryBuilder { get; internal set; }

		public BaseSQLContext SQLContext => QueryBuilder?.SQLContext ?? new BaseSQLContext();
	}

	/// <summary>Union parts of a query, in order.</summary>
	public class UnionGroup : QueryElement
	{
		internal readonly List<UnionSubQuery> Parts = new List<UnionSubQuery>();

		internal UnionGroup(QueryBuilder queryBuilder) : base(queryBuilder) { }

		public int Count => Parts.Count;

		public QueryElement this[int index] => Parts[index];
	}

	/// <summary>A whole SELECT statement (possibly a union), the main query or a derived table.</summary>
	public class SubQuery : UnionGroup
	{
		internal SubQuery(QueryBuilder queryBuilder, UnionSubQuery outer) : base(queryBuilder)
		{
			Outer = outer;
		}

		/// <summary>The select this query is nested in, null for the main query.</summary>
		internal UnionSubQuery Outer { get; }

		public UnionSubQuery FirstSelect() => Parts.Count == 0 ? null : Parts[0];

		public List<UnionSubQuery> PlainUnionSubQueries => Parts.ToList();

		internal bool IsEmpty => Parts.All(p => p.IsEmpty);

		public string SQL => Build(SqlFormat.Plain(QueryBuilder?.SyntaxProvider));

		internal string Build(SqlFormat format, bool forceDistinct = false)
		{
			if (IsEmpty) return string.Empty;
			var w = new SqlWriter(format);
			SqlBuilderCore.WriteQuery(w, this, forceDistinct);
			return w.ToString();
		}
	}

	/// <summary>One SELECT of a query.</summary>
	public class UnionSubQuery : QueryElement
	{
		internal UnionSubQuery(QueryBuilder queryBuilder, SubQuery owner) : base(queryBuilder)
		{
			Owner = owner;
			QueryColumnList = new QueryColumnList(this);
			FromClause = new DataSourceGroup(queryBuilder, null, this);
		}

		public SubQuery Owner { get; internal set; }

		/// <summary>UNION, UNION ALL, EXCEPT or INTERSECT before this part (empty for the first).</summary>
		public string UnionOperator { get; set; } = string.Empty;

		public bool Distinct { get; set; }

		/// <summary>TOP clause as written (e.g. "10" or "10 PERCENT"), or null.</summary>
		internal string Top { get; set; }

		/// <summary>LIMIT/OFFSET/FETCH tail as written, or null.</summary>
		internal string Tail { get; set; }

		public QueryColumnList QueryColumnList { get; }

		public DataSourceGroup FromClause { get; }

		/// <summary>WHERE conditions that are not a criterion on one column (e.g. an OR across columns).</summary>
		internal List<AstNode> ExtraWhere { get; } = new List<AstNode>();

		internal List<AstNode> ExtraHaving { get; } = new List<AstNode>();

		internal bool IsEmpty => QueryColumnList.Count == 0 && FromClause.Count == 0 && ExtraWhere.Count == 0;

		/// <summary>The select list as SQL text.</summary>
		public string SelectListString
		{
			get
			{
				var w = new SqlWriter(SqlFormat.Plain(QueryBuilder?.SyntaxProvider));
				SqlBuilderCore.WriteSelectList(w, this);
				return w.ToString();
			}
		}

		/// <summary>The GROUP BY list as SQL text, empty without grouping.</summary>
		public string GroupByClauseString
		{
			get
			{
				var w = new SqlWriter(SqlFormat.Plain(QueryBuilder?.SyntaxProvider));
				SqlBuilderCore.WriteGroupBy(w, this);
				return w.ToString();
			}
		}

		/// <summary>Adds a FROM source for the object, aliased when its name is already taken.</summary>
		public DataSource AddObject(MetadataObject metadataObject)
		{
			if (metadataObject == null) throw new ArgumentNullException(nameof(metadataObject));
			var ctx = SQLContext;
			var name = (SQLDatabaseObject)SQLQualifiedName.FromParts<SQLDatabaseObject>(ctx, new[] { metadataObject.Database?.Name, metadataObject.Schema?.Name, metadataObject.Name }.Where(s => !string.IsNullOrEmpty(s)));
			var source = new DataSourceObject(QueryBuilder, FromClause, name) { MetadataObject = metadataObject };
			var taken = new HashSet<string>(FromClause.AllDataSources().Where(d => d != source).Select(d => d.ReferenceName), StringComparer.OrdinalIgnoreCase);
			if (taken.Contains(source.ReferenceName))
			{
				int n = 1;
				while (taken.Contains(metadataObject.Name + n)) n++;
				source.Alias = metadataObject.Name + n;
			}
			FromClause.Items.Add(source);
			return source;
		}

		/// <summary>Selects a field of the object, adding the object to FROM when it is not there.</summary>
		public QueryColumnListItem AddField(MetadataObject metadataObject, MetadataField field)
		{
			var source = FromClause.AllDataSources().FirstOrDefault(d => d.MetadataObject == metadataObject) ?? AddObject(metadataObject);
			var item = QueryColumnList.AddField(source, field.Name);
			item.Select = true;
			return item;
		}

		/// <summary>Joins two FROM sources on one pair of fields (an inner join until the sides are changed).</summary>
		public Link AddLink(DataSource left, string leftField, DataSource right, string rightField)
		{
			var link = new Link(QueryBuilder) { LeftDatasource = left, LeftField = leftField, RightDatasource = right, RightField = rightField };
			link.SetCardinalities();
			FromClause.Links.Add(link);
			return link;
		}

		/// <summary>Binds the column references of an expression to this select's sources and fields.</summary>
		internal void Bind(AstNode node) => SqlBinder.Bind(this, node);
	}

	/// <summary>The column grid of a select: one row per selected, criteria, grouping or sorting expression.</summary>
	public class QueryColumnList : QueryElement, IEnumerable<QueryColumnListItem>
	{
		internal QueryColumnList(UnionSubQuery owner) : base(owner.QueryBuilder)
		{
			Owner = owner;
		}

		public UnionSubQuery Owner { get; }

		public List<QueryColumnListItem> Items { get; } = new List<QueryColumnListItem>();

		public int Count => Items.Count;

		public QueryColumnListItem this[int index] => Items[index];

		/// <summary>The sorted rows in ORDER BY sequence.</summary>
		public IEnumerable<QueryColumnListItem> OrderByItems => Items.Where(i => i.SortType != ItemSortType.NotSorted).OrderBy(i => i.SortOrder).ToList();

		/// <summary>Adds a row for a field of a FROM source.</summary>
		public QueryColumnListItem AddField(DataSource dataSource, string fieldName)
		{
			var ctx = SQLContext;
			var column = new SQLObjectColumn(ctx);
			column.Items.Add(new AstTokenIdentifier(ctx, fieldName));
			if (dataSource != null) column.Items.AddRange(dataSource.QualifierItems(ctx));
			var item = new QueryColumnListItem(this);
			item.SetExpression(new SQLExpressionColumn(ctx) { Column = column });
			Items.Add(item);
			return item;
		}

		/// <summary>Adds a row for an expression given as SQL text.</summary>
		public QueryColumnListItem AddExpression(string expression)
		{
			var item = new QueryColumnListItem(this);
			item.ExpressionString = expression;
			Items.Add(item);
			return item;
		}

		/// <summary>Removes the rows that are the given field of the given source.</summary>
		public void RemoveFields(DataSource dataSource, string fieldName)
		{
			Items.RemoveAll(i => i.ExpressionDatasource == dataSource && i.ExpressionColumnAST != null && string.Equals(i.ExpressionColumnAST.NonQualifiedNameNames, fieldName, StringComparison.OrdinalIgnoreCase));
		}

		public IEnumerator<QueryColumnListItem> GetEnumerator() => Items.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>The criteria of one grid row; setting past the end extends the list, trailing blanks are dropped.</summary>
	public class ConditionList : IEnumerable<string>
	{
		private readonly List<string> _items = new List<string>();

		public int Count => _items.Count;

		public string this[int index]
		{
			get => index < _items.Count ? _items[index] : string.Empty;
			set
			{
				while (_items.Count <= index) _items.Add(string.Empty);
				_items[index] = value ?? string.Empty;
				while (_items.Count > 0 && string.IsNullOrWhiteSpace(_items[_items.Count - 1])) _items.RemoveAt(_items.Count - 1);
			}
		}

		public void Clear() => _items.Clear();

		public IEnumerator<string> GetEnumerator() => _items.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>One row of the column grid.</summary>
	public class QueryColumnListItem : QueryElement
	{
		private ItemSortType _sortType;
		private ConditionType _conditionType;

		internal QueryColumnListItem(QueryColumnList owner) : base(owner.QueryBuilder)
		{
			Owner = owner;
		}

		public QueryColumnList Owner { get; }

		public QueryColumnList QueryColumnList => Owner;

		/// <summary>The row's expression (without its aggregate).</summary>
		public AstNode Expression { get; private set; }

		internal void SetExpression(AstNode expression)
		{
			Expression = expression;
			Owner.Owner.Bind(expression);
		}

		/// <summary>The row's expression as SQL; setting it parses the text.</summary>
		public string ExpressionString
		{
			get => Expression == null ? string.Empty : Expression.ToString();
			set
			{
				if (string.IsNullOrWhiteSpace(value)) { Expression = null; return; }
				SetExpression(SqlParser.ParseExpression(value, SQLContext, Owner.Owner));
			}
		}

		/// <summary>The column the row is, when its expression is a plain column reference.</summary>
		public SQLObjectColumn ExpressionColumnAST => (Expression as SQLExpressionColumn)?.Column;

		public MetadataField ExpressionField => ExpressionColumnAST?.MetadataField;

		public DataSource ExpressionDatasource => ExpressionColumnAST?.Datasource?.Data as DataSource;

		public string AliasString { get; set; } = string.Empty;

		/// <summary>The alias as parsed, with its quotes.</summary>
		internal AstTokenIdentifier AliasToken { get; set; }

		public bool Select { get; set; }

		public bool Grouping { get; set; }

		/// <summary>SUM, AVG, MIN, MAX, COUNT; "GROUP BY" groups by the row instead.</summary>
		public string AggregateString
		{
			get => _aggregate;
			set
			{
				if (value != null && value.Trim().Equals("GROUP BY", StringComparison.OrdinalIgnoreCase))
				{
					_aggregate = string.Empty;
					Grouping = true;
				}
				else
				{
					_aggregate = value?.Trim().ToUpperInvariant() ?? string.Empty;
				}
			}
		}
		private string _aggregate = string.Empty;

		public ItemSortType SortType
		{
			get => _sortType;
			set
			{
				if (value != ItemSortType.NotSorted && _sortType == ItemSortType.NotSorted)
				{
					SortOrder = Owner.Items.Where(i => i != this && i.SortType != ItemSortType.NotSorted).Select(i => i.SortOrder).DefaultIfEmpty(0).Max() + 1;
				}
				else if (value == ItemSortType.NotSorted)
				{
					SortOrder = 0;
				}
				_sortType = value;
			}
		}

		public string SortTypeString => _sortType == ItemSortType.Asc ? "Asc" : _sortType == ItemSortType.Desc ? "Desc" : string.Empty;

		/// <summary>Position in ORDER BY, from 1.</summary>
		public int SortOrder { get; set; }

		/// <summary>WHERE or HAVING; setting NoCondition clears the criteria.</summary>
		public ConditionType ConditionType
		{
			get => _conditionType;
			set
			{
				_conditionType = value;
				if (value == ConditionType.NoCondition) ConditionStrings.Clear();
			}
		}

		/// <summary>Criteria for the row, e.g. "= @Id" or "LIKE 'S%'"; entry k of every row forms OR-group k.</summary>
		public ConditionList ConditionStrings { get; } = new ConditionList();

		public int ConditionCount => ConditionStrings.Count;

		/// <summary>The row's expression with its aggregate around it.</summary>
		internal string FullExpressionText(SqlWriter w)
		{
			var inner = new SqlWriter(w.Format);
			Expression?.Write(inner);
			string text = inner.ToString();
			if (string.IsNullOrEmpty(_aggregate)) return text;
			return w.Format.Keyword(_aggregate) + "(" + text + ")";
		}
	}

	public abstract class DataSourceBase : QueryElement
	{
		internal DataSourceBase(QueryBuilder queryBuilder, DataSourceGroup parent) : base(queryBuilder)
		{
			Parent = parent;
		}

		public DataSourceGroup Parent { get; internal set; }

		/// <summary>A table's qualified name, a derived table's alias, a group's first source's name.</summary>
		public abstract string DataSourceName { get; }
	}

	/// <summary>FROM sources and the links that join them.</summary>
	public class DataSourceGroup : DataSourceBase
	{
		internal DataSourceGroup(QueryBuilder queryBuilder, DataSourceGroup parent, UnionSubQuery owner) : base(queryBuilder, parent)
		{
			Owner = owner;
		}

		public UnionSubQuery Owner { get; }

		public List<DataSourceBase> Items { get; } = new List<DataSourceBase>();

		public List<Link> Links { get; } = new List<Link>();

		public int Count => Items.Count;

		public DataSourceBase this[int index] => Items[index];

		public override string DataSourceName => AllDataSources().FirstOrDefault()?.DataSourceName;

		public IEnumerable<DataSource> GetVisibleDataSources() => AllDataSources().ToList();

		internal IEnumerable<DataSource> AllDataSources()
		{
			foreach (var item in Items)
			{
				if (item is DataSource ds) yield return ds;
				else if (item is DataSourceGroup g) foreach (var inner in g.AllDataSources()) yield return inner;
			}
		}
	}

	public abstract class DataSource : DataSourceBase
	{
		private string _alias;

		internal DataSource(QueryBuilder queryBuilder, DataSourceGroup parent) : base(queryBuilder, parent) { }

		public string Alias
		{
			get => _alias ?? string.Empty;
			set => _alias = string.IsNullOrWhiteSpace(value) ? null : value;
		}

		/// <summary>The alias as parsed, with its quotes.</summary>
		internal AstTokenIdentifier AliasToken { get; set; }

		public SQLAliasDefinition AliasAST => string.IsNullOrEmpty(_alias) ? null : new SQLAliasDefinition(SQLContext, _alias);

		/// <summary>The name the source is known by in the query, without its alias.</summary>
		public abstract string NameInQuery { get; }

		public virtual MetadataObject MetadataObject { get; internal set; }

		public DataSourceStatistics Statistics => new DataSourceStatistics(this);

		/// <summary>What columns are qualified with: the alias, else the name.</summary>
		internal string ReferenceName => string.IsNullOrEmpty(_alias) ? NameInQuery : _alias;

		internal abstract IEnumerable<string> ReferenceParts { get; }

		/// <summary>The qualifier of this source's columns as name nodes, innermost first (as SQLQualifiedName.Items holds them).</summary>
		internal IEnumerable<AstNode> QualifierItems(BaseSQLContext ctx)
		{
			if (!string.IsNullOrEmpty(Alias))
			{
				return new[] { AliasToken != null && AliasToken.Token == Alias ? AliasToken.Clone(ctx) : new AstTokenIdentifier(ctx, Alias) };
			}
			if (this is DataSourceObject o)
			{
				var items = o.DatabaseObject.Items.Select(i => i.Clone(ctx)).ToList();
				while (items.Count > 1 && string.IsNullOrEmpty((items[items.Count - 1] as AstToken)?.Token)) items.RemoveAt(items.Count - 1);
				return items;
			}
			return ReferenceParts.Reverse().Select(p => (AstNode)new AstTokenIdentifier(ctx, p)).ToList();
		}
	}

	public class SQLAliasDefinition : AstNode
	{
		public SQLAliasDefinition(BaseSQLContext sqlContext, string alias) : base(sqlContext)
		{
			Alias = new AstTokenIdentifier(sqlContext, alias);
		}

		public AstTokenIdentifier Alias { get; }

		public override AstNode Clone(BaseSQLContext sqlContext) => new SQLAliasDefinition(sqlContext, Alias.Token);

		internal override void Write(SqlWriter w) => Alias.Write(w);
	}

	/// <summary>A table or view in FROM.</summary>
	public class DataSourceObject : DataSource
	{
		internal DataSourceObject(QueryBuilder queryBuilder, DataSourceGroup parent, SQLDatabaseObject databaseObject) : base(queryBuilder, parent)
		{
			DatabaseObject = databaseObject;
		}

		public SQLDatabaseObject DatabaseObject { get; }

		public SQLFromSource DataSourceAST => new SQLFromSource(SQLContext, this);

		/// <summary>The object's own name, without schema, database or alias.</summary>
		public override string NameInQuery => DatabaseObject.NonQualifiedNameNames;

		public override string DataSourceName => DatabaseObject.QualifiedName;

		internal override IEnumerable<string> ReferenceParts => string.IsNullOrEmpty(Alias) ? DatabaseObject.Parts : new[] { Alias };
	}

	/// <summary>A derived table: (SELECT ...) alias.</summary>
	public class DataSourceQuery : DataSource
	{
		internal DataSourceQuery(QueryBuilder queryBuilder, DataSourceGroup parent, SubQuery query) : base(queryBuilder, parent)
		{
			Query = query;
		}

		public SubQuery Query { get; }

		public IEnumerable<object> Children => new object[] { Query };

		public override string NameInQuery => Alias;

		public override string DataSourceName => Alias;

		public override MetadataObject MetadataObject { get => null; internal set { } }

		internal override IEnumerable<string> ReferenceParts => new[] { Alias };

		/// <summary>The output column names of the derived table.</summary>
		internal IEnumerable<string> OutputNames => Query.FirstSelect()?.QueryColumnList.Items.Where(i => i.Select).Select(i => !string.IsNullOrEmpty(i.AliasString) ? i.AliasString : i.ExpressionColumnAST?.NonQualifiedNameNames).Where(n => n != null) ?? Enumerable.Empty<string>();
	}

	/// <summary>A join between two FROM sources, on a pair of fields or on an expression.</summary>
	public class Link : QueryElement
	{
		internal Link(QueryBuilder queryBuilder) : base(queryBuilder) { }

		public DataSource LeftDatasource { get; set; }
		public DataSource RightDatasource { get; set; }
		public string LeftField { get; set; }
		public string RightField { get; set; }
		public LinkSideType LeftType { get; set; } = LinkSideType.Inner;
		public LinkSideType RightType { get; set; } = LinkSideType.Inner;
		public LinkCardinality LeftCardinality { get; set; } = LinkCardinality.Many;
		public LinkCardinality RightCardinality { get; set; } = LinkCardinality.One;

		/// <summary>The ON condition; when null it is LeftField = RightField.</summary>
		public AstNode LinkExpression { get; set; }

		/// <summary>Takes the cardinalities from a foreign key between the two objects on these fields.</summary>
		internal void SetCardinalities()
		{
			var left = LeftDatasource?.MetadataObject;
			var right = RightDatasource?.MetadataObject;
			if (left == null || right == null) return;
			bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
			var forward = left.Items.ForeignKeys.FirstOrDefault(k => k.ReferencedObject == right && (LeftField == null || k.Fields.Any(f => Same(f, LeftField))));
			if (forward != null)
			{
				LeftCardinality = forward.Cardinality == MetadataForeignKeyCardinality.Multiple ? LinkCardinality.Many : LinkCardinality.One;
				RightCardinality = forward.ReferencedCardinality == MetadataForeignKeyCardinality.Multiple ? LinkCardinality.Many : LinkCardinality.One;
				return;
			}
			var backward = right.Items.ForeignKeys.FirstOrDefault(k => k.ReferencedObject == left && (RightField == null || k.Fields.Any(f => Same(f, RightField))));
			if (backward != null)
			{
				RightCardinality = backward.Cardinality == MetadataForeignKeyCardinality.Multiple ? LinkCardinality.Many : LinkCardinality.One;
				LeftCardinality = backward.ReferencedCardinality == MetadataForeignKeyCardinality.Multiple ? LinkCardinality.Many : LinkCardinality.One;
			}
		}
	}

	public class StatisticsOutputColumn
	{
		public string Expression { get; internal set; }
		public string ColumnName { get; internal set; }
		public MetadataObject MetadataObject { get; internal set; }
		public MetadataField MetadataField { get; internal set; }
	}

	public class StatisticsDatabaseObject
	{
		public SQLQualifiedName ObjectName { get; internal set; }
		public MetadataObject MetadataObject { get; internal set; }
	}

	public class StatisticsDatabaseObjectField
	{
		public SQLObjectColumn ObjectName { get; internal set; }
		public MetadataField MetadataField { get; internal set; }
	}

	/// <summary>What a query outputs and reads.</summary>
	public class QueryStatistics
	{
		internal QueryStatistics() { }

		public List<StatisticsOutputColumn> OutputColumns { get; } = new List<StatisticsOutputColumn>();
		public List<StatisticsDatabaseObject> UsedDatabaseObjects { get; } = new List<StatisticsDatabaseObject>();
		public List<StatisticsDatabaseObjectField> UsedDatabaseObjectFields { get; } = new List<StatisticsDatabaseObjectField>();
	}

	/// <summary>The objects and fields one FROM source reads (for a derived table, those of its query).</summary>
	public class DataSourceStatistics
	{
		internal DataSourceStatistics(DataSource source)
		{
			var stats = new QueryStatistics();
			if (source is DataSourceQuery q) SqlStatistics.Collect(q.Query, stats);
			else if (source is DataSourceObject o)
			{
				stats.UsedDatabaseObjects.Add(new StatisticsDatabaseObject { ObjectName = o.DatabaseObject, MetadataObject = o.MetadataObject });
				SqlStatistics.CollectFieldsOf(o, stats);
			}
			UsedDatabaseObjects = stats.UsedDatabaseObjects;
			UsedDatabaseObjectFields = stats.UsedDatabaseObjectFields;
		}

		public List<StatisticsDatabaseObject> UsedDatabaseObjects { get; }
		public List<StatisticsDatabaseObjectField> UsedDatabaseObjectFields { get; }
	}
}
