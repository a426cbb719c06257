// Stand-in for the ActiveQueryBuilder component, newer API generation (ActiveQueryBuilder.Core),
// as used by the Visual Basic parts (009 Visible.ToString.vb, 010, 015). Each type is a view of
// the older generation's object (ActiveDatabaseSoftware.ActiveQueryBuilder) that converts to and
// from it, so code of one generation can hand its values to code written for the other.
using Old = ActiveDatabaseSoftware.ActiveQueryBuilder;

namespace ActiveQueryBuilder.Core
{
	/// <summary>The non-visual query: its SQL text and model, held by a query builder.</summary>
	public class SQLQuery
	{
		public SQLQuery() : this(new Old.QueryBuilder()) { }

		public SQLQuery(Old.QueryBuilder queryBuilder)
		{
			QueryBuilder = queryBuilder ?? throw new System.ArgumentNullException(nameof(queryBuilder));
		}

		public Old.QueryBuilder QueryBuilder { get; }

		public string SQL
		{
			get => QueryBuilder.SQL;
			set => QueryBuilder.SQL = value;
		}

		public static implicit operator SQLQuery(Old.QueryBuilder queryBuilder) => queryBuilder == null ? null : new SQLQuery(queryBuilder);

		public static implicit operator Old.QueryBuilder(SQLQuery query) => query?.QueryBuilder;

		public override bool Equals(object obj) => obj is SQLQuery other && other.QueryBuilder == QueryBuilder;

		public override int GetHashCode() => QueryBuilder.GetHashCode();
	}

	public class DataSourceBase
	{
		protected DataSourceBase(Old.DataSourceBase source)
		{
			Source = source;
		}

		public Old.DataSourceBase Source { get; }

		public string DataSourceName => Source.DataSourceName;

		/// <summary>The view of the right kind for a source of the older generation.</summary>
		public static DataSourceBase Wrap(Old.DataSourceBase source)
		{
			switch (source)
			{
				case null: return null;
				case Old.DataSourceObject o: return new DataSourceObject(o);
				case Old.DataSourceQuery q: return new DataSourceQuery(q);
				case Old.DataSourceGroup g: return new DataSourceGroup(g);
				default: throw new System.NotSupportedException();
			}
		}

		public static implicit operator DataSourceBase(Old.DataSourceBase source) => Wrap(source);

		public static implicit operator Old.DataSourceBase(DataSourceBase source) => source?.Source;

		public override bool Equals(object obj) => obj is DataSourceBase other && other.Source == Source;

		public override int GetHashCode() => Source.GetHashCode();
	}

	public class DataSourceGroup : DataSourceBase
	{
		public DataSourceGroup(Old.DataSourceGroup source) : base(source) { }

		public new Old.DataSourceGroup Source => (Old.DataSourceGroup)base.Source;

		public static implicit operator DataSourceGroup(Old.DataSourceGroup source) => source == null ? null : new DataSourceGroup(source);

		public static implicit operator Old.DataSourceGroup(DataSourceGroup source) => source?.Source;
	}

	public class DataSource : DataSourceBase
	{
		protected DataSource(Old.DataSource source) : base(source) { }

		public new Old.DataSource Source => (Old.DataSource)base.Source;

		public string Alias
		{
			get => Source.Alias;
			set => Source.Alias = value;
		}

		public string NameInQuery => Source.NameInQuery;

		public static implicit operator DataSource(Old.DataSource source) => (DataSource)Wrap(source);

		public static implicit operator Old.DataSource(DataSource source) => source?.Source;
	}

	public class DataSourceObject : DataSource
	{
		public DataSourceObject(Old.DataSourceObject source) : base(source) { }

		public new Old.DataSourceObject Source => (Old.DataSourceObject)base.Source;

		/// <summary>The object's name as written in the query.</summary>
		public SQLQualifiedName DatabaseObject => Source.DatabaseObject == null ? null : new SQLQualifiedName(Source.DatabaseObject);

		public static implicit operator DataSourceObject(Old.DataSourceObject source) => source == null ? null : new DataSourceObject(source);

		public static implicit operator Old.DataSourceObject(DataSourceObject source) => source?.Source;
	}

	public class DataSourceQuery : DataSource
	{
		public DataSourceQuery(Old.DataSourceQuery source) : base(source) { }

		public new Old.DataSourceQuery Source => (Old.DataSourceQuery)base.Source;

		public static implicit operator DataSourceQuery(Old.DataSourceQuery source) => source == null ? null : new DataSourceQuery(source);

		public static implicit operator Old.DataSourceQuery(DataSourceQuery source) => source?.Source;
	}

	public class SQLQualifiedName
	{
		public SQLQualifiedName(Old.SQLQualifiedName name)
		{
			Name = name;
		}

		public Old.SQLQualifiedName Name { get; }

		public string QualifiedName => Name.QualifiedName;

		public string NonQualifiedNameNames => Name.NonQualifiedNameNames;

		public static implicit operator SQLQualifiedName(Old.SQLQualifiedName name) => name == null ? null : new SQLQualifiedName(name);

		public static implicit operator Old.SQLQualifiedName(SQLQualifiedName name) => name?.Name;
	}
}

namespace ActiveQueryBuilder.Core.QueryTransformer
{
	/// <summary>Same values as ActiveDatabaseSoftware.ActiveQueryBuilder.QueryTransformer.QueryTransformerSelectMode.</summary>
	public enum QueryTransformerSelectMode
	{
		Normal = 0,
		Distinct = 1,
		SelectDistinct = 2
	}
}
