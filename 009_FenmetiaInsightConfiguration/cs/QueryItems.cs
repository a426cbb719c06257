// Query building items of Fenmetia.Insight.Configuration (select, sort and filter items with their
// table paths), relationships, tables and the query builder context. Missing in the first commit;
// written from their callers.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;
    using System.Xml.Serialization;
    using ActiveDatabaseSoftware.ActiveQueryBuilder;

    /// <summary>
    /// A column of a query together with the path of tables (joins) that reaches it from the
    /// query's first table.
    /// </summary>
    public class QueryItem
    {
        public QueryItem(QueryItemType itemType, DBColumn column, IEnumerable<IDBTable> tablePath)
            : this(itemType, column, null, tablePath)
        {
        }

        public QueryItem(QueryItemType itemType, DBColumn column, string alias, IEnumerable<IDBTable> tablePath)
        {
            Type = itemType;
            Column = column;
            _alias = alias;
            Path = tablePath == null ? new List<IDBTable>() : tablePath.ToList();
            IsValid = true;
        }

        private string _alias;

        public QueryItemType Type { get; set; }

        public DBColumn Column { get; private set; }

        /// <summary>The tables from the first one of the query to the column's.</summary>
        public IList<IDBTable> Path { get; private set; }

        /// <summary>The alias given, else the column's alias, else its name.</summary>
        public string ColumnAlias
        {
            get
            {
                if (!string.IsNullOrEmpty(_alias)) return _alias;
                if (Column == null) return null;
                return string.IsNullOrEmpty(Column.Alias) ? Column.Name : Column.Alias;
            }
            set { _alias = value; }
        }

        /// <summary>The path as text, as stored with a list in the workbook: each table as Schema.TableName|Alias, separated by ';' (see PathItem).</summary>
        public string TablePathStr
        {
            get { return string.Join(";", Path.Select(t => new PathItem(t.Schema, t.TableName, t.Alias).ToString())); }
        }

        /// <summary>The alias of the column's own table (the last of the path).</summary>
        public string TableAlias
        {
            get
            {
                var table = Path.LastOrDefault() ?? (Column == null ? null : Column.Table);
                return table == null ? null : table.Alias;
            }
        }

        /// <summary>The column with its table path (TablePathStr/column name): the same column reached the same way.</summary>
        public string PathStr
        {
            get { return TablePathStr + "/" + (Column == null ? null : Column.Name); }
        }

        public bool IsValid { get; set; }

        public bool IsSkipped
        {
            get { return Type == QueryItemType.SkippedColumn; }
        }

        public bool IsFunction
        {
            get { return Type == QueryItemType.Formula || Type == QueryItemType.CustomDBQuery; }
        }

        public override string ToString()
        {
            return PathStr + ":" + ColumnAlias;
        }
    }

    /// <summary>A column of a list as it is laid out on the sheet.</summary>
    public class SelectItem : QueryItem
    {
        public SelectItem(DBColumn column)
            : this(column, column == null || column.Table == null ? null : new[] { column.Table })
        {
        }

        public SelectItem(DBColumn column, IEnumerable<IDBTable> tablePath)
            : base(QueryItemType.Column, column, tablePath)
        {
            Visible = true;
        }

        public SelectItem(DBColumn column, string alias, IEnumerable<IDBTable> tablePath)
            : base(QueryItemType.Column, column, alias, tablePath)
        {
            Visible = true;
        }

        /// <summary>A column with its client aggregate (group) and whether a pivot shows its detail.</summary>
        public SelectItem(DBColumn column, IEnumerable<IDBTable> tablePath, string group, bool showDetail)
            : this(column, tablePath)
        {
            Group = group;
            ShowDetail = showDetail;
        }

        /// <summary>The database aggregate of the column ("SUM", "COUNT" ...), none when empty.</summary>
        public string DBAggregate { get; set; }

        /// <summary>The client aggregate (a ColumnAggregate name: "Sum", "Count" ...), none when empty.</summary>
        public string Group { get; set; }

        /// <summary>The formula of a function column ({$n} stands for column n).</summary>
        public string Formula { get; set; }

        public bool Visible { get; set; }

        public bool ShowDetail { get; set; }

        /// <summary>The column's cells on the sheet.</summary>
        public Fenmetia.Insight.Interfaces.Excel.IRange Range { get; set; }

        public bool IsAggregate()
        {
            ColumnAggregate aggregate;
            return (!string.IsNullOrEmpty(Group) && Enum.TryParse(Group, true, out aggregate) && aggregate != ColumnAggregate.NoSelectedAggregate)
                || !string.IsNullOrEmpty(DBAggregate);
        }

        /// <summary>Takes the settings of the list's column definition of the same field.</summary>
        public void MergeColumn(Column column)
        {
            if (column == null) return;
            if (!string.IsNullOrEmpty(column.HeaderText)) ColumnAlias = column.HeaderText;
            if (!string.IsNullOrEmpty(column.Formula)) Formula = column.Formula;
            Visible = column.Visible;
        }

        /// <summary>A placeholder for a column the query does not give (keeps the positions).</summary>
        public static SelectItem GetSkippedSelectItem(string name = null)
        {
            return new SelectItem(new DBColumn(name, null, (IDBTable)null), name, null) { Type = QueryItemType.SkippedColumn };
        }

        /// <summary>A column computed by a formula on the sheet.</summary>
        public static SelectItem GetFunctionSelectItem(string name, string group, string formula)
        {
            return new SelectItem(new DBColumn(name, null, (IDBTable)null), name, null) { Type = QueryItemType.Formula, Group = group, Formula = formula };
        }

        /// <summary>One item per column of a query result.</summary>
        public static SelectItemCollection GetSelectItemsFromExecutionResult(System.Data.DataTable result)
        {
            var items = new SelectItemCollection();
            if (result == null) return items;
            foreach (System.Data.DataColumn dataColumn in result.Columns)
            {
                // Columns of a query's result are query columns (headed and filled from the result).
                items.Add(new SelectItem(new DBColumn(dataColumn.ColumnName, null, (IDBTable)null), dataColumn.ColumnName, null) { Type = QueryItemType.QueryColumn });
            }
            return items;
        }

        /// <summary>
        /// The items of a query result laid out by the object's column definitions: each defined
        /// column takes the result column of its field (a formula column needs none); with
        /// autoGenerateColumns the result columns without a definition follow.
        /// </summary>
        public static SelectItemCollection GetSelectItemsFromExecutionResultAndColumns(System.Data.DataTable result, IEnumerable<Column> columns, bool autoGenerateColumns, IEnumerable<IDBTable> tables)
        {
            var fromResult = GetSelectItemsFromExecutionResult(result);
            var items = new SelectItemCollection();
            var used = new HashSet<SelectItem>();
            foreach (var column in columns ?? Enumerable.Empty<Column>())
            {
                var field = string.IsNullOrEmpty(column.DataField) ? column.Name : column.DataField;
                var item = fromResult.FirstOrDefault(i => string.Equals(i.ColumnAlias, field, StringComparison.OrdinalIgnoreCase));
                if (item == null)
                {
                    item = string.IsNullOrEmpty(column.Formula) ? GetSkippedSelectItem(column.HeaderText ?? field) : GetFunctionSelectItem(column.HeaderText ?? column.Name, null, column.Formula);
                }
                else
                {
                    used.Add(item);
                }
                item.MergeColumn(column);
                items.Add(item);
            }
            if (autoGenerateColumns)
            {
                items.AddRange(fromResult.Where(i => !used.Contains(i)));
            }
            return items;
        }
    }

    public class SortItem : QueryItem
    {
        public SortItem(DBColumn column, IEnumerable<IDBTable> tablePath)
            : this(column, tablePath, "Asc")
        {
        }

        public SortItem(DBColumn column, IEnumerable<IDBTable> tablePath, string sort)
            : base(QueryItemType.Column, column, tablePath)
        {
            Sort = sort;
        }

        /// <summary>"Asc" or "Desc".</summary>
        public string Sort { get; set; }
    }

    public class SelectItemCollection : QueryItemCollection<SelectItem>
    {
        public SelectItemCollection() { }

        public SelectItemCollection(IEnumerable<SelectItem> items) : base(items) { }

        public IEnumerable<SelectItem> GetVisibleSelectItems()
        {
            return this.Where(item => item.Visible).ToList();
        }

        public IEnumerable<SelectItem> GetAggregateItems()
        {
            return this.Where(item => item.IsAggregate()).ToList();
        }

        /// <summary>The items a pivot groups by: the visible ones without an aggregate.</summary>
        public IEnumerable<SelectItem> GetGroupedItems()
        {
            return this.Where(item => item.Visible && !item.IsSkipped && !item.IsAggregate()).ToList();
        }

        /// <summary>
        /// A pivot table makes its data fields' aggregates itself, from each column's client
        /// aggregate (Group): a column aggregated only in the database gives it no function. A pivot
        /// table without aggregates lays out its columns as row fields.
        /// </summary>
        public void ValidateAggregates(XDIFObjectType objectType)
        {
            ColumnAggregate aggregate;
            if ((objectType == XDIFObjectType.PivotTable || objectType == XDIFObjectType.FlattenedPivotTable)
                && this.Any(item => item.Visible && item.IsAggregate() && !(Enum.TryParse(item.Group, true, out aggregate) && aggregate != ColumnAggregate.NoSelectedAggregate)))
            {
                throw new InsightException("A pivot table aggregates a column only with Sum, Count, Avg, Min or Max.");
            }
        }

        /// <summary>Takes the column aliases from the header cells of the range (row, or column of a horizontal list).</summary>
        public void LoadColumnAliasesFromRange(Fenmetia.Insight.Interfaces.Excel.IRange range, XDIFObjectType objectType)
        {
            if (range == null) return;
            var horizontal = objectType == XDIFObjectType.HorizontalList;
            for (int i = 0; i < Count; i++)
            {
                var cell = horizontal ? range[i + 1, 1] : range[1, i + 1];
                var text = cell == null || cell.Value2 == null ? null : Convert.ToString(cell.Value2);
                if (!string.IsNullOrEmpty(text)) this[i].ColumnAlias = text;
            }
        }

        /// <summary>
        /// A function column's formula with its {$n} tokens as the addresses of the row's cells in
        /// column n (counted from the object's first column; rows and columns swap for a
        /// horizontal list). An empty formula gives "[Enter formula here]".
        /// </summary>
        public string GetResolvedFormula(string formula, Fenmetia.Insight.Interfaces.Excel.IRange target, XDIFObjectType objectType, bool hasHeader, int rowIndex, bool absolute)
        {
            if (string.IsNullOrWhiteSpace(formula)) return "[Enter formula here]";
            var horizontal = objectType == XDIFObjectType.HorizontalList;
            var row = rowIndex + (hasHeader ? 2 : 1);
            return System.Text.RegularExpressions.Regex.Replace(formula, @"\{\$(\d+)\}", m =>
            {
                var column = int.Parse(m.Groups[1].Value);
                var cell = horizontal ? target[column, row] : target[row, column];
                return cell.get_Address(absolute, absolute);
            });
        }
    }

    /// <summary>Compares query items by column, and optionally by alias and table path.</summary>
    public class QueryItemComparer : IEqualityComparer<QueryItem>
    {
        private readonly StringComparison _comparison;
        private readonly bool _checkAliases;
        private readonly bool _checkPaths;

        public QueryItemComparer() : this(true, false, true) { }

        public QueryItemComparer(bool checkAliases, bool caseSensitive, bool checkPaths)
        {
            _checkAliases = checkAliases;
            _checkPaths = checkPaths;
            _comparison = StringHelper.GetOrdinalComparison(caseSensitive);
        }

        public bool Equals(QueryItem x, QueryItem y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (x == null || y == null) return false;
            var xName = x.Column == null ? null : x.Column.Name;
            var yName = y.Column == null ? null : y.Column.Name;
            return string.Equals(xName, yName, _comparison)
                && (!_checkAliases || string.Equals(x.ColumnAlias, y.ColumnAlias, _comparison))
                && (!_checkPaths || string.Equals(x.PathStr, y.PathStr, _comparison));
        }

        public int GetHashCode(QueryItem obj)
        {
            return (obj.Column == null || obj.Column.Name == null ? string.Empty : obj.Column.Name).ToUpperInvariant().GetHashCode();
        }
    }

    /// <summary>One table of a query item's path.</summary>
    public class PathItem
    {
        public PathItem(string schema, string tableName, string aliasName)
        {
            Schema = schema;
            TableName = tableName;
            AliasName = aliasName;
        }

        public string Schema { get; private set; }

        public string TableName { get; private set; }

        public string AliasName { get; private set; }

        /// <summary>Reads Schema.TableName|Alias (schema and alias optional; the default schema where none).</summary>
        public static PathItem Parse(string path, string defaultSchema)
        {
            path = path ?? string.Empty;
            string alias = null;
            var bar = path.IndexOf('|');
            if (bar >= 0)
            {
                alias = path.Substring(bar + 1);
                path = path.Substring(0, bar);
            }
            var dot = path.LastIndexOf('.');
            var schema = dot >= 0 ? path.Substring(0, dot) : defaultSchema;
            var table = dot >= 0 ? path.Substring(dot + 1) : path;
            return new PathItem(string.IsNullOrEmpty(schema) ? defaultSchema : schema, table, string.IsNullOrEmpty(alias) ? null : alias);
        }

        public override string ToString()
        {
            return (string.IsNullOrEmpty(Schema) ? string.Empty : Schema + ".") + TableName + (string.IsNullOrEmpty(AliasName) ? string.Empty : "|" + AliasName);
        }
    }

    /// <summary>
    /// Compares table names that may carry a schema; a name without one is in the default schema.
    /// </summary>
    public class TableNameStringComparer : IEqualityComparer<string>, IComparer<string>
    {
        private readonly StringComparison _comparison;
        private readonly string _defaultSchema;

        public TableNameStringComparer(bool caseSensitive) : this(caseSensitive, null) { }

        public TableNameStringComparer(bool caseSensitive, string defaultSchema)
        {
            _comparison = StringHelper.GetOrdinalComparison(caseSensitive);
            _defaultSchema = defaultSchema ?? string.Empty;
        }

        private string Qualify(string name)
        {
            name = (name ?? string.Empty).Trim();
            var dot = name.LastIndexOf('.');
            if (dot < 0) return _defaultSchema + "." + name;
            if (dot == 0) return _defaultSchema + name;
            return name;
        }

        public bool Equals(string x, string y)
        {
            return string.Equals(Qualify(x), Qualify(y), _comparison);
        }

        public int GetHashCode(string obj)
        {
            return Qualify(obj).ToUpperInvariant().GetHashCode();
        }

        public int Compare(string x, string y)
        {
            return string.Compare(Qualify(x), Qualify(y), _comparison);
        }
    }

    /// <summary>Serialised form of a relationship (join) between two tables of a data model.</summary>
    public class RelationshipInfo : NamedConfigurationNode, IRelationship
    {
        [XmlAttribute] public string DisplayName { get; set; }
        [XmlAttribute] public string FromObjectName { get; set; }
        [XmlAttribute] public string ToObjectName { get; set; }
        [XmlArray("FromColumns"), XmlArrayItem("Column")] public DBColumnInfo[] FromDBColumns { get; set; }
        [XmlArray("ToColumns"), XmlArrayItem("Column")] public DBColumnInfo[] ToDBColumns { get; set; }
        /// <summary>The cardinality: "1..1", "1..n", "n..1" or "n..n".</summary>
        [XmlAttribute] public string Type { get; set; }
        [XmlAttribute] public string Visible { get; set; }

        IList<IDBColumn> IRelationship.FromDBColumns
        {
            get { return FromDBColumns ?? new DBColumnInfo[0]; }
        }

        IList<IDBColumn> IRelationship.ToDBColumns
        {
            get { return ToDBColumns ?? new DBColumnInfo[0]; }
        }
    }

    /// <summary>Runtime relationship of a data model.</summary>
    public class Relationship : NamedConfigurationNode, IRelationship
    {
        private DBColumnCollection _fromDBColumns;
        private DBColumnCollection _toDBColumns;

        public Relationship(IRelationship relationship)
            : base(relationship)
        {
            SetParent(relationship.Parent);
            DisplayName = relationship.DisplayName;
            FromObjectName = relationship.FromObjectName;
            ToObjectName = relationship.ToObjectName;
            Type = relationship.Type;
            Visible = relationship.Visible;
            var source = relationship as Relationship;
            if (source != null) IsFromDatabase = source.IsFromDatabase;
            _fromDBColumns = new DBColumnCollection(this);
            _toDBColumns = new DBColumnCollection(this);
            foreach (var column in relationship.FromDBColumns ?? Enumerable.Empty<IDBColumn>())
                _fromDBColumns.Add(new DBColumn(column, (IDBTable)null), true);
            foreach (var column in relationship.ToDBColumns ?? Enumerable.Empty<IDBColumn>())
                _toDBColumns.Add(new DBColumn(column, (IDBTable)null), true);
        }

        public string DisplayName { get; set; }
        public string FromObjectName { get; set; }
        public string ToObjectName { get; set; }
        public string Type { get; set; }
        public string Visible { get; set; }

        /// <summary>True when the relationship was read from the database's foreign keys or a query.</summary>
        public bool IsFromDatabase { get; set; }

        public DBColumnCollection FromDBColumns
        {
            get { return _fromDBColumns; }
        }

        public DBColumnCollection ToDBColumns
        {
            get { return _toDBColumns; }
        }

        IList<IDBColumn> IRelationship.FromDBColumns
        {
            get { return _fromDBColumns.Cast<IDBColumn>().ToList(); }
        }

        IList<IDBColumn> IRelationship.ToDBColumns
        {
            get { return _toDBColumns.Cast<IDBColumn>().ToList(); }
        }

        private string[] Sides
        {
            get { return (Type ?? "1..n").Split(new[] { ".." }, StringSplitOptions.None); }
        }

        private bool IsMany(int side)
        {
            var sides = Sides;
            return sides.Length > side && !sides[side].Trim().Equals("1");
        }

        public bool IsOneToMany { get { return !IsMany(0) && IsMany(1); } }
        public bool IsManyToOne { get { return IsMany(0) && !IsMany(1); } }
        public bool IsManyToMany { get { return IsMany(0) && IsMany(1); } }

        /// <summary>The display name; when it is empty and useDefault, the name of the table it leads to.</summary>
        public string GetDisplayName(bool useDefault)
        {
            if (!string.IsNullOrWhiteSpace(DisplayName) || !useDefault) return DisplayName;
            var table = GetToDBTable();
            return table != null && !string.IsNullOrEmpty(table.Alias) ? table.Alias : ToObjectName;
        }

        public DBModel GetModel()
        {
            return GetParent<DBModel>();
        }

        private DBTable FindTable(string qualifiedName)
        {
            var model = GetModel();
            if (model == null || string.IsNullOrEmpty(qualifiedName)) return null;
            var dot = qualifiedName.LastIndexOf('.');
            return dot > 0
                ? model.GetTable(qualifiedName.Substring(0, dot), qualifiedName.Substring(dot + 1))
                : model.GetTable(model.DefaultSchema, qualifiedName);
        }

        public DBTable GetFromDBTable()
        {
            return FindTable(FromObjectName);
        }

        public DBTable GetToDBTable()
        {
            return FindTable(ToObjectName);
        }

        public bool IsBetweenSameTables(Relationship other)
        {
            return other != null && string.Equals(FromObjectName, other.FromObjectName, StringComparison.OrdinalIgnoreCase)
                && string.Equals(ToObjectName, other.ToObjectName, StringComparison.OrdinalIgnoreCase);
        }

        public bool IsBetweenSameColumns(Relationship other)
        {
            return other != null
                && FromDBColumns.ItemNames.SequenceEqual(other.FromDBColumns.ItemNames, StringComparer.OrdinalIgnoreCase)
                && ToDBColumns.ItemNames.SequenceEqual(other.ToDBColumns.ItemNames, StringComparer.OrdinalIgnoreCase);
        }

        public XmlElement GetXMLElement(XmlDocument doc)
        {
            var element = doc.CreateElement("Relationship");
            element.SetAttribute("Name", Name ?? string.Empty);
            if (!string.IsNullOrEmpty(DisplayName)) element.SetAttribute("DisplayName", DisplayName);
            element.SetAttribute("FromObjectName", FromObjectName ?? string.Empty);
            element.SetAttribute("ToObjectName", ToObjectName ?? string.Empty);
            if (!string.IsNullOrEmpty(Type)) element.SetAttribute("Type", Type);
            if (!string.IsNullOrEmpty(Visible)) element.SetAttribute("Visible", Visible);
            foreach (var side in new[] { Tuple.Create("FromColumns", FromDBColumns), Tuple.Create("ToColumns", ToDBColumns) })
            {
                var columns = doc.CreateElement(side.Item1);
                foreach (var column in side.Item2)
                {
                    var columnElement = doc.CreateElement("Column");
                    columnElement.SetAttribute("Name", column.Name);
                    columns.AppendChild(columnElement);
                }
                element.AppendChild(columns);
            }
            return element;
        }
    }

    /// <summary>A table of a query as the query builder sees it.</summary>
    public struct SQLTable
    {
        public DataSource DataSource;
        public MetadataObject MetadataTable;
        public MetadataForeignKey FromRelation;
        public string Alias;
    }

    /// <summary>Tables of a query, found by alias or full name.</summary>
    public class SQLTableCollection : List<SQLTable>
    {
        private readonly StringComparison _comparison;

        public SQLTableCollection(bool caseSensitive)
        {
            _comparison = StringHelper.GetOrdinalComparison(caseSensitive);
        }

        private bool Matches(SQLTable table, string name)
        {
            return string.Equals(table.Alias, name, _comparison) ||
                   (table.MetadataTable != null && string.Equals(table.MetadataTable.NameFull, name, _comparison));
        }

        public bool Contains(string name)
        {
            return this.Any(t => Matches(t, name));
        }

        public bool Contains(MetadataObject metadataTable)
        {
            return this.Any(t => t.MetadataTable != null && t.MetadataTable.Equals(metadataTable));
        }

        public SQLTable this[string name]
        {
            get { return this.First(t => Matches(t, name)); }
        }

        public SQLTable this[MetadataObject metadataTable]
        {
            get { return this.First(t => t.MetadataTable != null && t.MetadataTable.Equals(metadataTable)); }
        }
    }

    /// <summary>A query builder and the connection it works for.</summary>
    public class QueryBuilderContext
    {
        public QueryBuilderContext(Connection connection, QueryBuilder queryBuilder)
        {
            Connection = connection;
            QueryBuilder = queryBuilder;
        }

        public Connection Connection { get; private set; }

        public QueryBuilder QueryBuilder { get; private set; }

        public bool CaseSensitive
        {
            get { return Connection != null && Connection.DataProvider != null && Connection.DataProvider.CaseSensitive; }
        }

        /// <summary>The first SELECT of the builder's query.</summary>
        public UnionSubQuery FirstSelect
        {
            get { return QueryBuilder.Query.FirstSelect(); }
        }
    }

    /// <summary>A named value of a data model, read from the database by its query.</summary>
    public class DBConstant : NamedConfigurationNode, IDBConstant
    {
        public DBConstant(IDBConstant constant)
            : base(constant)
        {
            QueryInfo = constant.Query;
        }

        public QueryInfo QueryInfo { get; private set; }

        QueryInfo IDBConstant.Query
        {
            get { return QueryInfo; }
        }

        public object Value { get; private set; }

        /// <summary>Reads the value: the first field of the first row of the query.</summary>
        public void LoadValueFromDb(Connection connection)
        {
            if (QueryInfo == null || connection == null) return;
            var executer = new QueryExecuter { Connection = connection, Query = new Query(QueryInfo) };
            var parameters = new ParameterCollection(this);
            using (var reader = executer.GetDataReader(parameters, System.Data.CommandBehavior.CloseConnection))
            {
                Value = reader.Read() ? reader.GetValue(0) : null;
            }
        }
    }

    /// <summary>Runtime form of a table (a list shown as an Excel table).</summary>
    public partial class Table : XDIFObjectBase, ITable
    {
        private readonly IXDIFObjectBase _info;
        private string _autoGenerateColumns;
        private ColumnInfo[] _columns;
        private bool _showEmptyText;

        public Table(TableInfo tableInfo)
            : this(tableInfo, tableInfo.AutoGenerateColumns, tableInfo.Columns, tableInfo.ShowEmptyText)
        {
        }

        /// <summary>An inline table (e.g. a drilldown's) from an object and its column settings.</summary>
        public Table(IXDIFObjectBase info, string autoGenerateColumns, ColumnInfo[] columns, bool showEmptyText)
            : base(info)
        {
            _info = info;
            _autoGenerateColumns = autoGenerateColumns;
            _columns = columns;
            _showEmptyText = showEmptyText;
        }

        public string AutoGenerateColumns
        {
            get { return _autoGenerateColumns; }
        }

        public bool ShowEmptyText
        {
            get { return _showEmptyText; }
        }

        /// <summary>The table's columns (built on each read).</summary>
        public Column[] Columns
        {
            get { return (_columns ?? new ColumnInfo[0]).Order().Select(c => new Column(c)).ToArray(); }
        }

        ColumnInfo[] IListTableBase.Columns
        {
            get { return _columns; }
        }

        public void MergeWith(ITable item)
        {
            base.MergeWith(item);
            if (!string.IsNullOrWhiteSpace(item.AutoGenerateColumns)) _autoGenerateColumns = item.AutoGenerateColumns;
            if (item.Columns != null) _columns = _columns == null ? item.Columns : _columns.MergeWith(item.Columns).ToArray();
            _showEmptyText = item.ShowEmptyText;
        }

        internal override void MergeWith(INamedConfigurationNode item)
        {
            if (item is ITable) MergeWith((ITable)item); else base.MergeWith(item);
        }

        public override string RibbonButtonXML
        {
            get { return string.Format(base.RibbonButtonXML, Name, "TableDynamicMenuButton_Action", "TableInsert"); }
        }

        public override XDIFObjectBase Clone()
        {
            return new Table(this, _autoGenerateColumns, _columns, _showEmptyText);
        }
    }
}
