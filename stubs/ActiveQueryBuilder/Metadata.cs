// Stand-in for the ActiveQueryBuilder component (ActiveDatabaseSoftware.ActiveQueryBuilder):
// the metadata container (databases, schemas, tables, fields, foreign keys) the configuration
// library fills from its data model, and the providers that read fields and tables from a live
// ADO.NET connection. Written from its callers in 009.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	[Flags]
	public enum MetadataLoadType
	{
		None = 0,
		LoadFromDataBase = 1,
		LoadFromODBC = 2
	}

	public enum MetadataForeignKeyCardinality
	{
		Unknown = 0,
		One = 1,
		Single = One,
		Multiple = 2
	}

	public class MetadataItem
	{
		private string _expression;
		private AstNode _expressionAst;

		internal MetadataItem(MetadataItem parent, string name)
		{
			Parent = parent;
			Name = name;
			Items = new MetadataList(this);
		}

		public string Name { get; set; }

		/// <summary>Friendly name written instead of <see cref="Name"/> when a builder uses alternative names.</summary>
		public string AltName { get; set; }

		public MetadataItem Parent { get; internal set; }

		public MetadataList Items { get; }

		/// <summary>The database namespace the item lives in, if any.</summary>
		public MetadataNamespace Database { get; internal set; }

		/// <summary>The schema namespace the item lives in, if any.</summary>
		public MetadataNamespace Schema { get; internal set; }

		/// <summary>The name with its database and schema (a field: its table's full name) in front.</summary>
		public string NameFull => this is MetadataField && Parent is MetadataObject table
			? table.NameFull + "." + Name
			: string.Join(".", new[] { Database?.Name, Schema?.Name, Name }.Where(s => !string.IsNullOrEmpty(s)));

		public MetadataContainer MetadataContainer
		{
			get
			{
				MetadataItem item = this;
				while (item != null && !(item is MetadataContainer)) item = item.Parent;
				return (MetadataContainer)item;
			}
		}

		/// <summary>SQL that defines a virtual object or field, parsed on demand into <see cref="ExpressionAST"/>.</summary>
		public string Expression
		{
			get => _expression;
			set { _expression = value; _expressionAst = null; }
		}

		public AstNode ExpressionAST
		{
			get
			{
				if (string.IsNullOrWhiteSpace(_expression)) return null;
				if (_expressionAst == null)
				{
					var ctx = new BaseSQLContext(MetadataContainer?.SyntaxProvider);
					try
					{
						_expressionAst = SqlParser.ParseExpressionOrQuery(_expression, ctx);
					}
					catch (SQLParsingException)
					{
						// Text the parser cannot read still marks the item as virtual.
						_expressionAst = new AstToken(ctx, _expression);
					}
				}
				return _expressionAst;
			}
		}

		public MetadataField AddField(string name)
		{
			var field = new MetadataField(this, name);
			Items.Add(field);
			return field;
		}

		public MetadataForeignKey AddForeignKey(string name)
		{
			var key = new MetadataForeignKey(this, name);
			Items.Add(key);
			return key;
		}

		/// <summary>Loads the children of the item from the container's metadata provider, if one is set.</summary>
		public virtual void LoadAll(bool withFields)
		{
		}

		public override string ToString() => NameFull;
	}

	public class MetadataNamespace : MetadataItem
	{
		internal MetadataNamespace(MetadataItem parent, string name) : base(parent, name) { }
	}

	public class MetadataObject : MetadataItem
	{
		private bool _fieldsLoaded;

		internal MetadataObject(MetadataItem parent, string name) : base(parent, name) { }

		public override void LoadAll(bool withFields)
		{
			if (_fieldsLoaded || ExpressionAST != null) return;
			var provider = MetadataContainer?.MetadataProvider;
			if (provider?.Connection == null) return;
			_fieldsLoaded = true;
			provider.LoadFields(this);
		}
	}

	public class MetadataField : MetadataItem
	{
		internal MetadataField(MetadataItem parent, string name) : base(parent, name) { }

		public DbType FieldType { get; set; } = DbType.Object;

		public MetadataObject Object => Parent as MetadataObject;
	}

	public class MetadataForeignKey : MetadataItem
	{
		internal MetadataForeignKey(MetadataItem parent, string name) : base(parent, name) { }

		/// <summary>The object that owns the key (the referencing side).</summary>
		public MetadataObject Object => Parent as MetadataObject;

		public MetadataObject ReferencedObject { get; set; }

		public MetadataNameList Fields { get; } = new MetadataNameList();

		public MetadataNameList ReferencedFields { get; } = new MetadataNameList();

		public MetadataForeignKeyCardinality Cardinality { get; set; } = MetadataForeignKeyCardinality.Multiple;

		public MetadataForeignKeyCardinality ReferencedCardinality { get; set; } = MetadataForeignKeyCardinality.One;
	}

	public class MetadataNameList : List<string>
	{
	}

	/// <summary>The children of a metadata item, with typed views.</summary>
	public class MetadataList : IEnumerable<MetadataItem>
	{
		private readonly List<MetadataItem> _items = new List<MetadataItem>();

		internal MetadataList(MetadataItem owner)
		{
			Owner = owner;
		}

		public MetadataItem Owner { get; }

		public int Count => _items.Count;

		public MetadataItem this[int index] => _items[index];

		internal void Add(MetadataItem item) => _items.Add(item);

		internal void Remove(MetadataItem item) => _items.Remove(item);

		public List<MetadataField> Fields => new MetadataTypedList<MetadataField>(this);

		public IEnumerable<MetadataObject> Objects => _items.OfType<MetadataObject>();

		public IEnumerable<MetadataObject> Tables => Objects;

		// Tables are kept directly in the container (their Database and Schema point at shared
		// namespaces), so these lists hold only namespaces added as children.
		public IEnumerable<MetadataNamespace> Databases => _items.OfType<MetadataNamespace>().Where(n => n.Database == null);

		public IEnumerable<MetadataNamespace> Schemas => _items.OfType<MetadataNamespace>().Where(n => n.Database != null);

		public MetadataForeignKeyList ForeignKeys => new MetadataForeignKeyList(this);

		/// <summary>
		/// Adds a table. A dotted name ("db.schema.table" or "schema.table") gives the table its
		/// database and schema; the table itself is kept in this list.
		/// </summary>
		public MetadataObject AddTable(string name)
		{
			if (name == null) throw new ArgumentNullException(nameof(name));
			var parts = SqlParser.SplitQualifiedName(name);
			var table = new MetadataObject(Owner, parts[parts.Count - 1]);
			if (parts.Count >= 2) table.Schema = Namespace(parts[parts.Count - 2], parts.Count >= 3 ? parts[parts.Count - 3] : null);
			if (parts.Count >= 3) table.Database = Namespace(parts[parts.Count - 3], null);
			_items.Add(table);
			return table;
		}

		private MetadataNamespace Namespace(string name, string database)
		{
			var container = Owner.MetadataContainer;
			return container.GetNamespace(database, name);
		}

		public IEnumerator<MetadataItem> GetEnumerator() => _items.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

		internal IEnumerable<MetadataItem> All => _items;

		/// <summary>A snapshot of one kind of child.</summary>
		private sealed class MetadataTypedList<T> : List<T> where T : MetadataItem
		{
			internal MetadataTypedList(MetadataList list) : base(list._items.OfType<T>()) { }
		}
	}

	public class MetadataForeignKeyList : IEnumerable<MetadataForeignKey>
	{
		private readonly MetadataList _list;

		internal MetadataForeignKeyList(MetadataList list)
		{
			_list = list;
		}

		public int Count => _list.All.OfType<MetadataForeignKey>().Count();

		public void Clear()
		{
			foreach (var key in _list.All.OfType<MetadataForeignKey>().ToList()) _list.Remove(key);
		}

		public IEnumerator<MetadataForeignKey> GetEnumerator() => _list.All.OfType<MetadataForeignKey>().ToList().GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	public class MetadataContainer : MetadataItem
	{
		private readonly List<MetadataNamespace> _namespaces = new List<MetadataNamespace>();

		public MetadataContainer() : base(null, string.Empty) { }

		public BaseMetadataProvider MetadataProvider { get; set; }

		public BaseSyntaxProvider SyntaxProvider { get; set; }

		/// <summary>Every object in the container, including those under namespaces.</summary>
		internal IEnumerable<MetadataObject> GetAllObjects()
		{
			var stack = new Stack<MetadataItem>();
			stack.Push(this);
			while (stack.Count > 0)
			{
				var item = stack.Pop();
				foreach (var child in item.Items)
				{
					if (child is MetadataObject o) yield return o;
					if (child is MetadataNamespace || child is MetadataContainer) stack.Push(child);
				}
			}
		}

		internal MetadataNamespace GetNamespace(string database, string name)
		{
			var ns = _namespaces.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase) && string.Equals(n.Database?.Name, database, StringComparison.OrdinalIgnoreCase));
			if (ns == null)
			{
				ns = new MetadataNamespace(this, name);
				if (database != null) ns.Database = GetNamespace(null, database);
				_namespaces.Add(ns);
			}
			return ns;
		}

		/// <summary>Reads the table list from the provider; with <paramref name="withFields"/> their fields too.</summary>
		public override void LoadAll(bool withFields)
		{
			if (MetadataProvider?.Connection == null) return;
			foreach (var name in MetadataProvider.LoadTableNames())
			{
				if (SqlParser.FindObject(this, name, false) == null) Items.AddTable(name);
			}
			if (withFields)
			{
				foreach (var table in Items.Objects.ToList()) table.LoadAll(true);
			}
		}
	}

	/// <summary>Reads tables and fields through an ADO.NET connection.</summary>
	public abstract class BaseMetadataProvider
	{
		public IDbConnection Connection { get; set; }

		/// <summary>Adds the fields of the table that the container does not hold yet.</summary>
		internal protected virtual void LoadFields(MetadataObject table)
		{
			bool opened = EnsureOpen();
			try
			{
				using (var command = Connection.CreateCommand())
				{
					command.CommandText = "SELECT * FROM " + QualifiedName(table) + " WHERE 1 = 0";
					using (var reader = command.ExecuteReader(CommandBehavior.SchemaOnly))
					{
						for (int i = 0; i < reader.FieldCount; i++)
						{
							string name = reader.GetName(i);
							if (table.Items.Fields.Any(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))) continue;
							var field = table.AddField(name);
							field.FieldType = ToDbType(reader.GetFieldType(i));
						}
					}
				}
			}
			finally
			{
				if (opened) Connection.Close();
			}
		}

		/// <summary>The names of the base tables and views, schema-qualified where the connection gives a schema.</summary>
		internal protected virtual IEnumerable<string> LoadTableNames()
		{
			var result = new List<string>();
			if (!(Connection is DbConnection db)) return result;
			bool opened = EnsureOpen();
			try
			{
				var tables = db.GetSchema("Tables");
				var nameColumn = tables.Columns.Contains("TABLE_NAME") ? "TABLE_NAME" : tables.Columns.Contains("table_name") ? "table_name" : null;
				var schemaColumn = tables.Columns.Contains("TABLE_SCHEMA") ? "TABLE_SCHEMA" : tables.Columns.Contains("table_schema") ? "table_schema" : tables.Columns.Contains("TABLE_SCHEM") ? "TABLE_SCHEM" : null;
				if (nameColumn == null) return result;
				foreach (DataRow row in tables.Rows)
				{
					string schema = schemaColumn == null ? null : row[schemaColumn] as string;
					if (schema != null && (schema == "pg_catalog" || schema == "information_schema" || schema == "sys")) continue;
					string name = Convert.ToString(row[nameColumn]);
					result.Add(string.IsNullOrEmpty(schema) ? name : schema + "." + name);
				}
			}
			finally
			{
				if (opened) Connection.Close();
			}
			return result;
		}

		private bool EnsureOpen()
		{
			if (Connection.State == ConnectionState.Open) return false;
			Connection.Open();
			return true;
		}

		protected virtual string QualifiedName(MetadataObject table)
		{
			var syntax = table.MetadataContainer?.SyntaxProvider ?? new GenericSyntaxProvider();
			return string.Join(".", new[] { table.Database?.Name, table.Schema?.Name, table.Name }.Where(s => !string.IsNullOrEmpty(s)).Select(syntax.QuoteIdentifierIfNeeded));
		}

		internal static DbType ToDbType(Type type)
		{
			if (type == null) return DbType.Object;
			switch (Type.GetTypeCode(type))
			{
				case TypeCode.String: case TypeCode.Char: return DbType.String;
				case TypeCode.Boolean: return DbType.Boolean;
				case TypeCode.Byte: return DbType.Byte;
				case TypeCode.SByte: return DbType.SByte;
				case TypeCode.Int16: return DbType.Int16;
				case TypeCode.Int32: return DbType.Int32;
				case TypeCode.Int64: return DbType.Int64;
				case TypeCode.UInt16: return DbType.UInt16;
				case TypeCode.UInt32: return DbType.UInt32;
				case TypeCode.UInt64: return DbType.UInt64;
				case TypeCode.Single: return DbType.Single;
				case TypeCode.Double: return DbType.Double;
				case TypeCode.Decimal: return DbType.Decimal;
				case TypeCode.DateTime: return DbType.DateTime;
			}
			if (type == typeof(Guid)) return DbType.Guid;
			if (type == typeof(byte[])) return DbType.Binary;
			if (type == typeof(TimeSpan)) return DbType.Time;
			if (type == typeof(DateTimeOffset)) return DbType.DateTimeOffset;
			return DbType.Object;
		}
	}

	/// <summary>A metadata provider for any ADO.NET connection (fields from a schema-only query, tables from GetSchema).</summary>
	public class UniversalMetadataProvider : BaseMetadataProvider
	{
	}
}
