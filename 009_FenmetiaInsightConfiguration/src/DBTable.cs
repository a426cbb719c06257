/*
 * Wraps a table definition from the configuration model and adds what callers need on top of it:
 * an optional alias, a parent table resolved by name, and a column collection built on first use.
 * That collection holds the table's own columns, then any inherited columns it lacks, then fields
 * read from the query builder metadata. Most properties read through to the wrapped definition and
 * fall back to names when a value is blank. Column lookups build a new column when nothing
 * matches. Clone, XML output and MergeWith copy, serialize or extend a table inside the same
 * parent model.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using ActiveDatabaseSoftware.ActiveQueryBuilder;
using Fenmetia.Insight;

namespace Fenmetia.Insight.Configuration {
	public class DBTable : NamedConfigurationNode, IDBTable
	{
		/// <summary>
		/// Placed between name and alias by ToString, so a table "Orders" with alias "O" prints as
		/// "Orders As O".
		/// </summary>
		private const string tableAliasSeparator = " As ";

		/// <summary>
		/// Set by every constructor; almost every property reads through to this wrapped
		/// definition.
		/// </summary>
		private IDBTable _dbTable;
		private DBColumnCollection _dbColumns;
		private string _alias;
		/// <summary>
		/// Cached parent table; filled on the first successful lookup in InheritsFrom.
		/// </summary>
		private IDBTable _inheritsFrom;

		/// <summary>
		/// Reuses the resolved parent when the wrapped definition is itself a DBTable; for a
		/// DBTableInfo it looks up its Inherits name in the model's DBTables. Without a model the
		/// result stays null and is not cached, so the lookup runs again on the next access.
		/// </summary>
		private IDBTable InheritsFrom
		{
			get
			{
				if (_inheritsFrom == null)
				{
					if (_dbTable != null)
					{
						if (_dbTable is DBTable)
						{
							_inheritsFrom = (_dbTable as DBTable).InheritsFrom;
						}
						else if (_dbTable is DBTableInfo)
						{
							DBModel dm = this.GetDBModel();
							if (dm != null)
							{
								_inheritsFrom = dm.DBTables[((DBTableInfo)_dbTable).Inherits];
							}
						}
					}
				}
				return _inheritsFrom;
			}
		}

		private MetadataObject _metaDataObject;
		/// <summary>
		/// Loaded only when the model is fully loaded and its connection has loaded the model, and
		/// only if the wait handle is acquired within 1 ms. Otherwise null is returned uncached, so
		/// a later access tries again.
		/// </summary>
		internal MetadataObject MetaDataObject
		{
			get
			{
				if (_metaDataObject == null)
				{
					DBModel dm = this.GetParent<DBModel>();
					if (dm != null && dm.LoadedMode == ModelLoadMode.Full
						&& dm.Connection != null && dm.Connection.ModelLoaded
						&& dm.QueryBuilderWaitHandle.WaitOne(1))
					{
						// The finally block signals the handle again even if the query builder
						// lookup throws, so later callers are not blocked.
						try
						{
							QueryBuilder qb = ActiveQueryBuilderHelper.GetQueryBuilder(dm.Connection);
							if (qb != null)
							{
								_metaDataObject = ActiveQueryBuilderHelper.GetMetadataObjectFromDBTable(qb.MetadataContainer, this, dm.CaseSensitive);
							}
						}
						finally
						{
							dm.QueryBuilderWaitHandle.Set();
						}
					}
				}
				return _metaDataObject;
			}
			set
			{
				_metaDataObject = value;
			}
		}

		internal DBTable(IDBTable DBTable) : base(DBTable)
		{
			_dbTable = DBTable;
		}

		internal DBTable(IDBTable DBTable, MetadataObject MetaDataObject) : base(DBTable)
		{
			_dbTable = DBTable;
			this.MetaDataObject = MetaDataObject;
		}

		internal DBTable(IDBTable DBTable, string @alias) : this(DBTable)
		{
			_alias = @alias;
			MetaDataObject = MetaDataObject;
		}

		internal DBTable(IDBTable DBTable, MetadataObject MetaDataObject, string @alias) : this(DBTable)
		{
			_alias = @alias;
			this.MetaDataObject = MetaDataObject;
		}

		public override string ToString()
		{
			string tName = Name;
			if (!string.IsNullOrEmpty(Alias))
			{
				tName = tName + tableAliasSeparator + Alias;
			}
			return tName;
		}

		/// <summary>
		/// Base equality must hold first. Schema and alias then act as wildcards when blank on
		/// either side: schema "dbo" matches a blank schema, but aliases "A" and "B" never match.
		/// Alias falls back to names, so it is rarely blank.
		/// </summary>
		public override bool Equals(object obj)
		{
			if (base.Equals(obj))
			{
				DBTable DBTableB = obj as DBTable;
				if (DBTableB == null)
				{
					return false;
				}
				else
				{
					bool isEqual = (string.IsNullOrWhiteSpace(Schema) ||
					                string.IsNullOrWhiteSpace(DBTableB.Schema) ||
					                DBTableB.Schema.Equals(Schema)) &&
					               (string.IsNullOrWhiteSpace(Alias) || string.IsNullOrWhiteSpace(DBTableB.Alias) || DBTableB.Alias.Equals(Alias));

					return isEqual;
				}
			}
			return false;
		}

		/// <summary>
		/// If a column with this name already exists, it is wrapped under the new alias; otherwise
		/// a column is built from the bare name. In both cases the result is bound to this table.
		/// </summary>
		private DBColumn CreateDBColumn(string columnName, string columnAlias)
		{
			IDBColumn col = this.DBColumns[columnName];
			if (col != null)
			{
				return new DBColumn(col, columnAlias, this);
			}
			else
			{
				return new DBColumn(columnName, columnAlias, this);
			}
		}

		/// <summary>
		/// Tries the exact name and alias pair first. If the alias equals the name, it retries with
		/// no alias. Last, it accepts a column named by the alias whose expression text equals
		/// columnName. For example, columnName "Price*Qty" with alias "Total" matches a Total
		/// column whose expression is "Price*Qty". If all three fail, a new column is returned.
		/// </summary>
		public DBColumn GetColumn(string columnName, string columnAlias, bool caseSensitive)
		{
			DBColumn clm = this.DBColumns[columnName, columnAlias, caseSensitive];
			if (clm == null && columnName.Equals(columnAlias, StringHelper.GetOrdinalComparison(caseSensitive)))
			{
				clm = this.DBColumns[columnName, (string)null, caseSensitive];
			}
			// sometimes columns are defined in the inherited table, but they are used as aliases
			if (clm == null && this.DBColumns.Contains(columnAlias, caseSensitive))
			{
				DBColumn clmAlias = this.DBColumns[columnAlias, caseSensitive];
				if (clmAlias.Expression != null && clmAlias.Expression.Text.Trim().Equals(columnName.Trim(), StringHelper.GetOrdinalComparison(caseSensitive)))
				{
					clm = clmAlias;
				}
			}
			if (clm == null)
			{
				return CreateDBColumn(columnName, columnAlias);
			}
			return clm;
		}

		public DBColumn GetColumn(string columnName, bool caseSensitive)
		{
			DBColumn clm = this.DBColumns[columnName, (string)null, caseSensitive];
			if (clm == null)
			{
				return CreateDBColumn(columnName, null);
			}
			return clm;
		}

		public DBColumn GetColumn(string columnName, string columnAlias)
		{
			DBColumn clm = this.DBColumns[columnName, columnAlias];
			if (clm == null)
			{
				return CreateDBColumn(columnName, columnAlias);
			}
			return clm;
		}

		/// <summary>
		/// Built by LoadDBColumns on first access and cached afterwards.
		/// </summary>
		public DBColumnCollection DBColumns
		{
			get
			{
				if (_dbColumns == null)
				{
					LoadDBColumns();
				}
				return _dbColumns;
			}
		}

		/// <summary>
		/// Name is compared with ==, so the match is ordinal and case-sensitive.
		/// </summary>
		public IList<Relationship> GetRelationships()
		{
			List<Relationship> relations = new List<Relationship>();
			IEnumerable<Relationship> tmp = GetDBModel().Relationships;
			if (tmp != null)
			{
				foreach (Relationship r in tmp)
				{
					if (r.FromObjectName == this.Name)
					{
						relations.Add(r);
					}
				}
			}
			return relations;
		}

		public IList<Relationship> GetRelationships(IEnumerable<string> types)
		{
			List<Relationship> relations = new List<Relationship>();
			IEnumerable<Relationship> tmp = GetDBModel().Relationships;
			if (tmp != null)
			{
				for (int i = 0; i <= tmp.Count() - 1; i++)
				{
					Relationship r = tmp.ElementAtOrDefault(i);
					// Keeps relationships from this table whose Type appears in the given list.
					if (r.FromObjectName == this.Name && types.Any(type => type == r.Type))
					{
						relations.Add(r);
					}
				}
			}
			return relations;
		}

		/// <summary>
		/// Nearest DBModel ancestor; may be null, which Schema and InheritsFrom check for.
		/// </summary>
		internal DBModel GetDBModel()
		{
			return (DBModel)GetParent(typeof(DBModel));
		}

		public bool IsVirtualTable
		{
			get
			{
				return this.Expression != null;
			}
		}

		public bool IsVisible
		{
			get
			{
				bool vis;
				// bool.TryParse ignores case, so "False" hides the table, while a null or
				// unparsable value counts as visible.
				if (bool.TryParse(_dbTable.Visible, out vis))
				{
					return vis;
				}
				else
				{
					return true;
				}
			}
		}

		IEnumerable<IDBColumn> IDBTable.DBColumns
		{
			get
			{
				return this.DBColumns;
			}
		}

		/// <summary>
		/// Priority order: explicit alias, then the definition's alias, then the parent table's
		/// alias, then the definition's name.
		/// </summary>
		public string Alias
		{
			get
			{
				if (!string.IsNullOrEmpty(_alias))
				{
					return _alias;
				}
				else if (!string.IsNullOrEmpty(_dbTable.Alias))
				{
					return _dbTable.Alias;
				}
				else if (this.InheritsFrom != null)
				{
					return InheritsFrom.Alias;
				}
				else
				{
					return _dbTable.Name;
				}
			}
		}

		public string AlternativeName
		{
			get
			{
				if (!string.IsNullOrEmpty(_dbTable.AlternativeName))
				{
					return _dbTable.AlternativeName;
				}
				else
				{
					return _dbTable.Name;
				}
			}
		}

		public string Description
		{
			get
			{
				return _dbTable.Description;
			}
		}

		public ExpressionInfo Expression
		{
			get
			{
				return _dbTable.Expression;
			}
		}

		public string Schema
		{
			get
			{
				// A physical table with a blank schema takes the model's default schema; a virtual
				// table keeps its own, possibly blank, schema.
				if (string.IsNullOrWhiteSpace(_dbTable.Schema) && !IsVirtualTable)
				{
					DBModel model = GetDBModel();
					if (model == null)
					{
						return null;
					}
					else
					{
						return model.DefaultSchema;
					}
				}
				else
				{
					return _dbTable.Schema;
				}
			}
		}

		public string TableName
		{
			get
			{
				if (string.IsNullOrEmpty(_dbTable.TableName))
				{
					return _dbTable.Name;
				}
				else
				{
					return _dbTable.TableName;
				}
			}
		}

		public string Visible
		{
			get
			{
				return _dbTable.Visible;
			}
		}

		public IEnumerable<DBLookupInfo> DBLookupInfos
		{
			get
			{
				return _dbTable.DBLookupInfos;
			}
		}

		public string Inherits
		{
			get
			{
				return _dbTable.Inherits;
			}
		}

		protected override object CloneAsObj()
		{
			return this.Clone();
		}

		/// <summary>
		/// Columns are deep-copied only if they are already loaded; otherwise the copy loads its
		/// own on first access. The copy shares the same parent, so it resolves the same model.
		/// </summary>
		public DBTable Clone()
		{
			DBTable t = new DBTable(this, MetaDataObject);
			if (this._dbColumns != null)
			{
				DBColumnCollection clmns = new DBColumnCollection(this);
				foreach (DBColumn c in this._dbColumns)
				{
					clmns.Add(c.Clone(), true);
				}
				t._dbColumns = clmns;
			}
			t.SetParent(this.Parent);
			return t;
		}

		/// <summary>
		/// Loaded columns are not copied, so the aliased copy rebuilds its columns when first
		/// asked.
		/// </summary>
		public DBTable Clone(string newAlias)
		{
			DBTable t = new DBTable(this, MetaDataObject, newAlias);
			t.SetParent(this.Parent);
			return t;
		}

		internal void LoadDBColumns()
		{
			// Assigned before loading, so any DBColumns access during the load returns this
			// collection instead of starting another load.
			_dbColumns = new DBColumnCollection(this);

			IEnumerable<IDBColumn> clms = _dbTable.DBColumns;
			if (InheritsFrom != null)
			{
				if (clms == null)
				{
					clms = InheritsFrom.DBColumns;
				}
				else
				{
					if (InheritsFrom.DBColumns != null)
					{
						NamedConfigurationNodeComparer<IDBColumn> compare = new NamedConfigurationNodeComparer<IDBColumn>();
						List<IDBColumn> concatClms = clms.ToList();
						// Inherited columns are added only when no column with a matching name
						// already exists, so the table's own definitions win.
						foreach (IDBColumn o in InheritsFrom.DBColumns)
						{
							if (!clms.Contains(o, compare))
							{
								concatClms.Add(o);
							}
						}
						clms = concatClms;
					}
				}
			}
			if (clms != null)
			{
				if (MetaDataObject != null && MetaDataObject.ExpressionAST == null)
				{
					MetaDataObject.LoadAll(true);
				}
				if (_dbTable is DBTableInfo)
				{
					// sort
					clms = clms.OrderBy(dbc => dbc.ColumnOrder).ThenBy((IDBColumn dbc) =>
					{
						if (!string.IsNullOrWhiteSpace(dbc.Alias))
						{
							return dbc.Alias;
						}
						else
						{
							return dbc.Name;
						}
					});
				}
				foreach (IDBColumn col in clms)
				{
					DBColumn clm = new DBColumn(col, _dbTable);
					// A column with no declared data type takes its type from the metadata field
					// of the same name, if there is one.
					if (string.IsNullOrWhiteSpace(col.DataType) && MetaDataObject != null)
					{
						MetadataField f = MetaDataObject.Items.GetFieldByName(col.Name);
						if (f != null)
						{
							clm.SetDataType(f);
						}
					}
					_dbColumns.Add(clm, true);
				}
			}

			if (MetaDataObject != null)
			{
				DBModel dm = this.GetParent<DBModel>();
				// Metadata fields missing from the collection are added, sorted by name with
				// AltName as alias. This happens when the definition has no columns of its own or
				// the model is fully loaded.
				if (_dbTable.DBColumns == null || (dm != null && dm.LoadedMode == ModelLoadMode.Full))
				{
					MetaDataObject.LoadAll(true);
					foreach (MetadataField mf in _metaDataObject.Items.Fields.OrderBy((MetadataField f) => f.Name))
					{
						if (!_dbColumns.Contains(mf.Name))
						{
							DBColumn clm = new DBColumn(mf.Name, mf.AltName, this);
							clm.SetDataType(mf);
							_dbColumns.Add(clm, true);
						}
					}
				}
			}
		}

		/// <summary>
		/// In extension mode Alias is left out and Extension="true" is written. Schema may be the
		/// model default, so that default is written too.
		/// </summary>
		public XmlElement GetXMLElement(XmlDocument doc, bool extension)
		{
			XmlElement DataTable = doc.CreateElement("DataTable");
			DataTable.SetAttribute("Name", this.Name);
			if (!extension)
			{
				DataTable.SetAttribute("Alias", this.Alias);
			}
			if (!string.IsNullOrWhiteSpace(this.Schema))
			{
				DataTable.SetAttribute("Schema", this.Schema);
			}
			if (extension)
			{
				DataTable.SetAttribute("Extension", XmlConvert.ToString(true));
			}
			DataTable.AppendChild(this.DBColumns.GetXMLElement(doc, extension));
			return DataTable;
		}

		/// <summary>
		/// The item counts as an extension if it, or any INamedConfigurationNode ancestor, is
		/// marked Extension; the walk stops at the first such node.
		/// </summary>
		internal override void MergeWith(INamedConfigurationNode item)
		{
			bool ext = item.Extension;
			if (!ext)
			{
				INamedConfigurationNode x = item.GetParent<INamedConfigurationNode>();
				while (!ext && x != null)
				{
					if (x.Extension)
					{
						ext = true;
					}
					else
					{
						x = x.GetParent<INamedConfigurationNode>();
					}
				}
			}
			this.MergeWith(item, ext);
		}

		internal void MergeWith(INamedConfigurationNode item, bool extension)
		{
			IDBTable t = item as IDBTable;
			if (t == null)
			{
				base.MergeWith(item);
				return;
			}

			// Only an extension with a non-blank alias replaces this table's alias.
			if (extension && !string.IsNullOrWhiteSpace(t.Alias))
			{
				_alias = t.Alias;
			}

			if (t.DBColumns != null)
			{
				// Existing DBColumn instances are kept as they are, and DBColumnInfo entries are
				// wrapped as columns of this table. Union drops duplicates by equality before they
				// are added or replace items. Reading this.DBColumns loads the current columns
				// first.
				IEnumerable<DBColumn> dbcols = t.DBColumns.OfType<DBColumn>().Union(t.DBColumns.OfType<DBColumnInfo>().Select(info => new DBColumn(info, this)));
				this.DBColumns.AddOrReplaceItems(dbcols);
			}
		}
	}
}
