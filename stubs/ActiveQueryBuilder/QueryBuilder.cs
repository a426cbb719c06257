// Stand-in for the ActiveQueryBuilder component (ActiveDatabaseSoftware.ActiveQueryBuilder):
// the non-visual QueryBuilder (SQL text <-> query model, with its metadata), the formatter
// PlainTextSQLBuilder and the QueryTransformer. Written from its callers in 009 and 010.
using System;
using System.Linq;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	/// <summary>Parses SQL into a query model against its metadata, and writes the model back as SQL.</summary>
	public class QueryBuilder : IDisposable
	{
		private BaseSyntaxProvider _syntaxProvider = new GenericSyntaxProvider();
		private BaseMetadataProvider _metadataProvider;

		public QueryBuilder()
		{
			MetadataContainer = new MetadataContainer { SyntaxProvider = _syntaxProvider };
			SQLContext = new BaseSQLContext(_syntaxProvider);
			Query = SqlParser.EmptyQuery(this);
		}

		public BaseSyntaxProvider SyntaxProvider
		{
			get => _syntaxProvider;
			set
			{
				_syntaxProvider = value ?? new GenericSyntaxProvider();
				SQLContext = new BaseSQLContext(_syntaxProvider);
				MetadataContainer.SyntaxProvider = _syntaxProvider;
			}
		}

		/// <summary>Reads tables and fields from a live connection; null keeps metadata to what is added.</summary>
		public BaseMetadataProvider MetadataProvider
		{
			get => _metadataProvider;
			set
			{
				_metadataProvider = value;
				MetadataContainer.MetadataProvider = value;
			}
		}

		public MetadataContainer MetadataContainer { get; }

		public BaseSQLContext SQLContext { get; private set; }

		/// <summary>True when the builder works from stored metadata only.</summary>
		public bool OfflineMode { get; set; }

		/// <summary>The query model.</summary>
		public SubQuery Query { get; private set; }

		/// <summary>
		/// The query as SQL. Setting parses the text into a new model (null or blank gives an empty
		/// query); text that is not a SELECT throws <see cref="SQLParsingException"/> and leaves the
		/// model unchanged.
		/// </summary>
		public string SQL
		{
			get => Query.Build(SqlFormat.Plain(_syntaxProvider));
			set => Query = string.IsNullOrWhiteSpace(value) ? SqlParser.EmptyQuery(this) : SqlParser.ParseQuery(value, this, null);
		}

		public QueryStatistics QueryStatistics
		{
			get
			{
				var stats = new QueryStatistics();
				SqlStatistics.Collect(Query, stats);
				return stats;
			}
		}

		// The SQL is written from the model each time it is read, so changes made between
		// BeginUpdate and EndUpdate need no holding back.
		public void BeginUpdate()
		{
		}

		public void EndUpdate()
		{
		}

		/// <summary>Empties the query; the metadata stays.</summary>
		public void Clear() => Query = SqlParser.EmptyQuery(this);

		public void Dispose()
		{
		}
	}

	public class QueryFormat
	{
		public int IndentGlobal { get; set; }
		public int IndentInPart { get; set; } = 4;
		public bool NewLineAfterPartKeywords { get; set; }
	}

	/// <summary>Writes a builder's query as formatted SQL.</summary>
	public class PlainTextSQLBuilder : IDisposable
	{
		public QueryBuilder QueryBuilder { get; set; }

		/// <summary>Writes virtual tables and fields as their defining SQL.</summary>
		public bool ExpandVirtualObjects { get; set; }

		public KeywordFormat KeywordFormat { get; set; } = KeywordFormat.UpperCase;

		public SkipKeywordMode OuterKeywordInLinks { get; set; }

		public SkipKeywordMode InnerKeywordInLinks { get; set; }

		/// <summary>Writes tables and fields by their alternative names where they have one.</summary>
		public bool UseAltNames { get; set; }

		public QueryFormat MainQueryFormat { get; } = new QueryFormat();

		public bool DynamicRightMargin { get; set; }

		public string SQL
		{
			get
			{
				if (QueryBuilder == null) return string.Empty;
				var format = new SqlFormat(QueryBuilder.SyntaxProvider)
				{
					LowerKeywords = KeywordFormat == KeywordFormat.LowerCase,
					ExpandVirtualObjects = ExpandVirtualObjects,
					UseAltNames = UseAltNames,
					SkipOuter = OuterKeywordInLinks == SkipKeywordMode.Reduce,
					SkipInner = InnerKeywordInLinks == SkipKeywordMode.Reduce,
					NewLines = MainQueryFormat.NewLineAfterPartKeywords,
					Indent = Math.Max(0, MainQueryFormat.IndentInPart)
				};
				return QueryBuilder.Query.Build(format);
			}
		}

		public void Dispose()
		{
		}
	}
}

namespace ActiveDatabaseSoftware.ActiveQueryBuilder.QueryTransformer
{
	public enum QueryTransformerSelectMode
	{
		Normal = 0,
		Distinct = 1,
		SelectDistinct = 2
	}

	/// <summary>Gives a builder's query with a changed select mode.</summary>
	public class QueryTransformer : IDisposable
	{
		public QueryBuilder QueryBuilder { get; set; }

		public QueryTransformerSelectMode SelectMode { get; set; }

		/// <summary>The query; Distinct and SelectDistinct make its first select SELECT DISTINCT.</summary>
		public string Sql => QueryBuilder == null ? string.Empty : QueryBuilder.Query.Build(SqlFormat.Plain(QueryBuilder.SyntaxProvider), SelectMode != QueryTransformerSelectMode.Normal);

		public void Dispose()
		{
		}
	}
}
