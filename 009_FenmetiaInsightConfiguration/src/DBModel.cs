/*
 * Builds a working database model, with tables, constants and relationships, from a stored model
 * description or a connection, and resolves parts of SQL command text against it using
 * ActiveQueryBuilder. The collections are built lazily from the wrapped IDBModel on first access,
 * and each entry is copied and parented to this model. Most text-taking public methods follow the
 * same order: wait on the shared handle, get the connection's query builder, load the text as its
 * last valid SELECT, call the matching QueryBuilder overload, and release the handle in a finally
 * block. Table lookups funnel into the five-argument GetTable, which tries exact matches, then
 * virtual tables, then looser name matches. MergeWith and LoadFromQueryBuilder fold further tables
 * and relationships into the same lazily built collections.
 */
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    using ActiveDatabaseSoftware.ActiveQueryBuilder;
    using System;
    using System.Collections.Generic;
    using System.Dynamic;
    using System.Linq;
    using System.Xml.Serialization;
    using System.Xml;
    using System.Data;
    /// <summary>
    /// Implements IDBModel itself, so one DBModel can serve as the source for another through the
    /// copy constructor and Clone.
    /// </summary>
    public class DBModel : NamedConfigurationNode, IDBModel
    {
        #region Private Variables

        /// <summary>
        /// Source description the lazy collection getters copy from; the IDBModel constructor
        /// stores the given model and the Connection constructors store a new DBModelInfo.
        /// </summary>
        IDBModel _DBModel;
        /// <summary>
        /// Lazily built cache; it stays null until DBTables is first read.
        /// </summary>
        DBTableCollection _DBTables;
        /// <summary>
        /// Lazily built cache; it stays null until DBConstants is first read.
        /// </summary>
        DBConstantCollection _DBConstants;
        /// <summary>
        /// Lazily built cache; it stays null until Relationships is first read.
        /// </summary>
        RelationshipCollection _relationships;
        /// <summary>
        /// Fallback schema for lookups that have no schema of their own; MergeWith fills it in when
        /// it is blank.
        /// </summary>
        string _defaultSchema;
        /// <summary>
        /// Needed by every method that calls CheckConnection, and the source of LoadModelMode, the
        /// data provider and the query builder.
        /// </summary>
        Connection _connection;

        #endregion


        #region Constructors

        /// <summary>
        /// Sets neither a source model nor a connection, so callers must supply both before using
        /// the collections or the query methods.
        /// </summary>
        public DBModel() : base()
        {
            _loadedMode = ModelLoadMode.NotSet;
        }

        /// <summary>
        /// Copy constructor: takes the source's default schema and wait handle, but not its
        /// connection, which Clone assigns afterwards.
        /// </summary>
        public DBModel(IDBModel DBModel) : base(DBModel)
        {
            this._loadedMode = ModelLoadMode.NotSet;
            SetParent(DBModel);
            this._DBModel = DBModel;
            this._defaultSchema = DBModel.DefaultSchema;
            // The parameter is tested against the DBModel type here; when the source is a DBModel,
            // both models share one handle and so take turns on the same query builder.
            if (DBModel is DBModel)
                _qbWaitHandle = ((DBModel)DBModel).QueryBuilderWaitHandle;
            else
                _qbWaitHandle = new System.Threading.AutoResetEvent(true);
        }

        /// <summary>
        /// The AutoResetEvent starts signaled, so the first WaitOne goes through at once.
        /// </summary>
        public DBModel(Connection connection) : this(connection, new System.Threading.AutoResetEvent(true))
        { }
        /// <summary>
        /// Passing a handle lets several models on one connection serialize their use of the same
        /// query builder.
        /// </summary>
        public DBModel(Connection connection, System.Threading.EventWaitHandle loadWaitHandle) : base(connection)
        {
            this._loadedMode = ModelLoadMode.NotSet;
            SetParent(connection);
            // A fresh DBModelInfo gives the lazy getters a source to read from before any tables
            // are loaded.
            this._DBModel = new DBModelInfo();
            this._connection = connection;
            _qbWaitHandle = loadWaitHandle;
        }
        #endregion


        #region Public Properties

        /// <summary>
        /// Used as a lock around the query builder: each caller calls WaitOne before loading SQL
        /// and Set in a finally block, so with an AutoResetEvent only one waiter goes through per
        /// Set.
        /// </summary>
        private System.Threading.EventWaitHandle _qbWaitHandle;
        internal System.Threading.EventWaitHandle QueryBuilderWaitHandle
        {
            get { return _qbWaitHandle; }
        }

        internal Connection Connection
        {
            get { return this._connection; }
            private set { this._connection = value; }
        }

        private ModelLoadMode _loadedMode;

        /// <summary>
        /// Resolved lazily: while the stored mode is NotSet and a connection exists, the first read
        /// copies the connection's LoadModelMode and caches it; without a connection it stays
        /// NotSet.
        /// </summary>
        public ModelLoadMode LoadedMode
        {
            get
            {
                if (this._loadedMode == ModelLoadMode.NotSet && _connection != null)
                    this._loadedMode = _connection.LoadModelMode;
                return this._loadedMode;
            }
            private set { this._loadedMode = value; }
        }

        /// <summary>
        /// On first read, each constant of the source model is wrapped in a new DBConstant parented
        /// to this model, so changes here do not touch the source objects.
        /// </summary>
        public DBConstantCollection DBConstants
        {
            get
            {
                if ((this._DBConstants == null))
                {
                    this._DBConstants = (DBConstantCollection)(new DBConstantCollection(this));
                    DBConstantCollection constants = this._DBConstants;
                    if ((this._DBModel.DBConstants != null))
                    {
                        foreach (IDBConstant constant in this._DBModel.DBConstants)
                        {
                            DBConstant dbConstant = (DBConstant)new DBConstant(constant);
                            dbConstant.SetParent(this);
                            constants.Add(dbConstant, true);
                        }
                    }
                }
                return this._DBConstants;
            }
        }

        /// <summary>
        /// On first read, each table of the source model is wrapped in a new DBTable parented to
        /// this model; a null source collection leaves the collection empty.
        /// </summary>
        public DBTableCollection DBTables
        {
            get
            {
                if ((this._DBTables == null))
                {
                    this._DBTables = new DBTableCollection(this);
                    DBTableCollection tables = this._DBTables;
                    if ((this._DBModel.DBTables != null))
                    {
                        foreach (IDBTable table in this._DBModel.DBTables)
                        {
                            DBTable dbTable = (DBTable)new DBTable(table);
                            dbTable.SetParent(this);
                            tables.Add(dbTable, true);
                        }
                    }
                }

                return this._DBTables;
            }
        }

        /// <summary>
        /// The field is assigned before loading, so if LoadRelationshipsFromModelInfo throws on a
        /// duplicate name, the partly filled collection stays cached and later reads return it
        /// without throwing again.
        /// </summary>
        public RelationshipCollection Relationships
        {
            get
            {
                if ((this._relationships == null))
                {
                    this._relationships = new RelationshipCollection(this);
                    this.LoadRelationshipsFromModelInfo(this._relationships);
                }
                return this._relationships;
            }
        }

        /// <summary>
        /// Prefers a data provider found among the parents and falls back to the connection's
        /// provider; with neither, it throws InvalidOperationException, so callers without a
        /// provider or connection must avoid it.
        /// </summary>
        public bool CaseSensitive
        {
            get
            {
                bool retval;
                var parentProvider = GetParent<IDataProvider>();
                if (parentProvider == null & this._connection != null)
                    parentProvider = this._connection.DataProvider;
                if (parentProvider != null)
                    retval = parentProvider.CaseSensitive;
                else
                    throw new InvalidOperationException("DBModel has no related dataprovider or connection");
                return retval;
            }
        }

        public string DefaultSchema
        {
            get { return this._defaultSchema; }
            private set { this._defaultSchema = value; }
        }

        #endregion


        #region Public Methods

        /// <summary>
        /// Counts only the FROM items of the first SELECT in the last valid SELECT statement of the
        /// text.
        /// </summary>
        public int GetTableCountFromCommandText(string text)
        {
            CheckConnection();
            int retval;
            try
            {
                // The wait comes inside the try, and the finally signals the handle even when the
                // SQL fails to load, so later callers are not blocked.
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetTableCountFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Counts top-level FROM items of the first SELECT; it relies on the builder's Query being
        /// a SubQuery.
        /// </summary>
        int GetTableCountFromCommandText(QueryBuilder queryBuilder)
        {
            return ((SubQuery)queryBuilder.Query).FirstSelect().FromClause.Count;
        }

        /// <summary>
        /// Returns the first FROM item, by position, that resolves to a table in this model.
        /// </summary>
        public DBTable GetFromTableFromCommandText(string text)
        {
            CheckConnection();
            DBTable retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetFromTableFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }
        /// <summary>
        /// Tries FROM indexes from 0 upward and stops at the first one that resolves; with no FROM
        /// items the upper bound is -1, the loop does not run and the result is null.
        /// </summary>
        public DBTable GetFromTableFromCommandText(QueryBuilder queryBuilder)
        {
            DBTable retval = null;
            var qtc = checked(this.GetTableCountFromCommandText(queryBuilder) - 1);
            for (int i = 0; i <= qtc; i = checked(i + 1))
            {
                retval = this.GetTableFromCommandText(queryBuilder, i);
                if (retval != null)
                    break;
            }
            return retval;
        }

        /// <summary>
        /// Resolves the FROM item at the given position of the first SELECT.
        /// </summary>
        public DBTable GetTableFromCommandText(string text, int tableIndex)
        {
            CheckConnection();
            DBTable retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetTableFromCommandText(queryBuilder, tableIndex);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }
        /// <summary>
        /// Index 0 goes through the helper's GetFirstDataSource, while other indexes read the FROM
        /// clause directly. The schema starts as DefaultSchema and is replaced only when the data
        /// source is bound to a metadata object. An empty table name gives null.
        /// </summary>
        public DBTable GetTableFromCommandText(QueryBuilder queryBuilder, int tableIndex)
        {
            CheckConnection();
            DBTable retval = null;
            if (this.GetTableCountFromCommandText(queryBuilder) > 0)
            {
                string tableName = null;
                string tableAlias = null;
                // Unbound data sources, such as derived tables, keep the default schema and use
                // the name as written in the query.
                string schema = this.DefaultSchema;

                DataSource dataSource;
                if (tableIndex == 0)
                    dataSource = ActiveQueryBuilderHelper.GetFirstDataSource(((SubQuery)queryBuilder.Query).FirstSelect(), true);
                else
                    dataSource = (DataSource)((SubQuery)queryBuilder.Query).FirstSelect().FromClause[tableIndex];
                var datasourceObject = dataSource.MetadataObject;
                if (datasourceObject != null)
                {
                    tableName = datasourceObject.ShortName();
                    tableAlias = dataSource.Alias;
                    schema = datasourceObject.SchemaName();
                }
                else
                {
                    tableName = dataSource.DataSourceName;
                    tableAlias = dataSource.Alias;
                }
                if (!string.IsNullOrEmpty(tableName))
                    retval = this.GetTable(schema, tableName, tableAlias, dataSource);

            }
            return retval;
        }
        /// <summary>
        /// Finds the FROM item whose name and alias both match and returns that table from the
        /// model.
        /// </summary>
        public DBTable GetTableFromCommandText(string text, string tableName, string tableAlias)
        {
            CheckConnection();
            DBTable retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetTableFromCommandText(queryBuilder, tableName, tableAlias);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }
        /// <summary>
        /// Matches names with the model's case rule: for example, with case-insensitive comparison,
        /// "ORDERS o" in the query matches tableName "orders" and alias "O". On a match it looks
        /// the table up under DefaultSchema, not under the data source's own schema.
        /// </summary>
        public DBTable GetTableFromCommandText(QueryBuilder queryBuilder, string tableName, string tableAlias)
        {
            CheckConnection();
            DBTable retval = null;
            var comparison = this.CaseSensitive == false ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            var count = ((SubQuery)queryBuilder.Query).FirstSelect().FromClause.Count;
            for (int x = 0; x < count; x = checked(x + 1))
            {
                DataSource dataSource = (DataSource)((SubQuery)queryBuilder.Query).FirstSelect().FromClause[x];
                string ds_name = dataSource.MetadataObject != null ? dataSource.MetadataObject.ShortName() : dataSource.DataSourceName;
                string ds_alias = dataSource.Alias;
                if (string.Equals(ds_name, tableName, comparison) && ds_alias.Equals(tableAlias, comparison))
                {
                    retval = GetTable(DefaultSchema, tableName, tableAlias);
                    break;
                }
            }
            return retval;
        }

        /// <summary>
        /// Returns the resolved tables of every FROM item, starting at index 0.
        /// </summary>
        public IEnumerable<DBTable> GetTablesFromCommandText(string text)
        {
            return GetTablesFromCommandText(text, 0);
        }

        /// <summary>
        /// Unlike the other text overloads, this one does not call CheckConnection before taking
        /// the handle.
        /// </summary>
        public IEnumerable<DBTable> GetTablesFromCommandText(string text, int startAtTableIndex)
        {
            IEnumerable<DBTable> retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetTablesFromCommandText(queryBuilder, startAtTableIndex);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Collects the tables from startAtTableIndex onward and skips positions that do not
        /// resolve. For example, with 3 FROM items and a start of 1, it tries indexes 1 and 2; with
        /// a start equal to the count, the range is empty and the list is empty.
        /// </summary>
        public IEnumerable<DBTable> GetTablesFromCommandText(QueryBuilder queryBuilder, int startAtTableIndex)
        {
            List<DBTable> results = new List<DBTable>();
            var count = this.GetTableCountFromCommandText(queryBuilder);
            if (count >= startAtTableIndex)
            {
                var qtc = checked(count - 1);
                for (int i = startAtTableIndex; i <= qtc; i = checked(i + 1))
                {
                    var newDBTable = this.GetTableFromCommandText(queryBuilder, i);
                    if (newDBTable != null)
                        results.Add(newDBTable);
                }
            }
            return results;
        }

        /// <summary>
        /// Resolves a data source to a model table. Bound data sources use their metadata schema
        /// and name. Unbound ones use an empty schema and, for a subquery source, carry its SQL as
        /// the expression, so a matching virtual table or an ad-hoc copy can be found.
        /// </summary>
        private DBTable GetTable(DataSource dataSource)
        {
            DBTable retval = null;
            if (dataSource.MetadataObject != null)
            {
                string tableAlias = dataSource.Alias;
                string tableSchemaName = dataSource.MetadataObject.SchemaName();
                string tableName = dataSource.MetadataObject.ShortName();
                retval = GetTable(tableSchemaName, tableName, tableAlias, dataSource);
            }
            else
            {
                string expression = null;
                var dsq = dataSource as DataSourceQuery;
                if (dsq != null)
                {
                    var ss = dsq.Children.OfType<SubQuery>().FirstOrDefault();
                    if (ss != null)
                    {
                        expression = ss.SQL;
                    }
                }
                // When the source reads exactly one database object, that object's unqualified
                // name is tried first; otherwise, or if that fails, the name the source has in the
                // query is used.
                if (dataSource.Statistics.UsedDatabaseObjects.Count == 1)
                {
                    var dataSourceName = dataSource.Statistics.UsedDatabaseObjects.Single().ObjectName.NonQualifiedNameNames;
                    retval = GetTable(string.Empty, dataSourceName, dataSource.Alias, expression);
                }
                if (retval == null)
                    retval = GetTable(string.Empty, dataSource.NameInQuery, dataSource.Alias, expression);
            }
            return retval;
        }

        /// <summary>
        /// Finds the model column behind a select-list item. It tries the item's data source first,
        /// then guesses a table from the item's expression tree, and finally creates an unnamed
        /// ad-hoc table holding a single column named after the whole expression, so the table is
        /// never null by the column lookup.
        /// </summary>
        private DBColumn GetColumn(QueryColumnListItem criteriaItem)
        {
            DebugUtilities.Requires<ArgumentNullException>(criteriaItem != null, "criteriaItem IsNot Nothing");


            CriteriaItemManager ci = new CriteriaItemManager(criteriaItem, CaseSensitive);
            DataSource dataSource = ci.DataSource;
            DBTable dBTable = null;
            if (dataSource != null)
            {
                dBTable = GetTable(dataSource);
            }

            if (dBTable == null)
            {
                if(criteriaItem.ExpressionColumnAST != null)
                {
                    //Its just a guess at this point should do a better heuristics provided the lib gives us the info we need
                    //Ok it really does not we have to guess considering possibility of field semantics
                    foreach (var item in criteriaItem.ExpressionColumnAST.Skip(1))
                    {
                        dBTable = DBTables[item.ToString()];
                        if (dBTable != null)
                            break;
                    }
                }
                if (dBTable == null)
                    dBTable = CreateDBTable(string.Empty, new string[] { criteriaItem.ExpressionString });

            }
            // The field name comes from the criteria manager and the alias from the item itself,
            // and both are matched with the model's case rule.
            string fieldName = ci.GetFieldName();
            string alias = criteriaItem.AliasString;
            DBColumn retval = dBTable.GetColumn(fieldName, alias, CaseSensitive);

            return retval;
        }

        /// <summary>
        /// Resolves a column reference taken from a join expression; it returns null when the
        /// reference has no data source or its table is not in the model.
        /// </summary>
        private DBColumn GetColumn(SQLObjectColumn sqlColumn)
        {
            if (sqlColumn == null)
                throw new ArgumentNullException("sqlColumn");

            DBColumn retval = null;

            if (sqlColumn.Datasource != null)
            {
                // The column's data source node carries the DataSource as its data, so the cast
                // gives back the FROM item that the reference points to.
                var ds = (DataSource)sqlColumn.Datasource.Data;
                if (ds != null)
                {
                    string alias = ds.Alias;
                    DBTable dBTable;
                    if (ds.MetadataObject != null)
                    {
                        string schemaName = ds.MetadataObject.SchemaName();
                        string tableName = ds.MetadataObject.ShortName();

                        dBTable = GetTable(schemaName, tableName, alias);
                    }
                    else
                    {
                        // For unbound sources the schema is null and the name is the one used in
                        // the query.
                        dBTable = GetTable(null, ds.NameInQuery, ds.Alias);
                    }

                    // Only the unqualified field name is used, and no column alias is passed,
                    // because join expressions carry none.
                    string fieldName = ((SQLQualifiedName)sqlColumn).NonQualifiedNameNames;
                    string fieldAlias = null;
                    if (dBTable != null)
                        retval = dBTable.GetColumn(fieldName, fieldAlias, CaseSensitive);
                }
            }
            return retval;
        }

        /// <summary>
        /// Returns one select item for each output column of the first SELECT, with star
        /// expressions expanded.
        /// </summary>
        public SelectItemCollection GetSelectItemsFromCommandText(string text)
        {

            CheckConnection();
            SelectItemCollection retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetSelectItemsFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Walks the selected list items. Star items are expanded into every column of their data
        /// source, and other items resolve to a single column. When an item does not resolve and
        /// the query is a UNION, the same position in the later UNION parts is tried. Any failure
        /// is wrapped in an ArgumentException.
        /// </summary>
        public SelectItemCollection GetSelectItemsFromCommandText(QueryBuilder queryBuilder)
        {
            CheckConnection();
            SelectItemCollection retval;
            var retval2 = new SelectItemCollection();
            if (((SubQuery)queryBuilder.Query).FirstSelect() != null)
            {
                try
                {
                    // Only items marked Select are output columns; the rest of the list holds
                    // items used only for sorting or filtering.
                    var qlret = ((SubQuery)queryBuilder.Query).FirstSelect().QueryColumnList.Items.Where(item => item.Select);
                    var qtc = checked(qlret.Count() - 1);
                    for (int i = 0; i <= qtc; i = checked(i + 1))
                    {
                        var item = qlret.ElementAtOrDefault(i);
                        // The position in the full list, not in the filtered one, lines up with
                        // the column lists of the UNION parts. For example, with items [a (not
                        // selected), b, c], the filtered item at index 1 is c, whose full-list
                        // index is 2.
                        var itemIndex = ((SubQuery)queryBuilder.Query).FirstSelect().QueryColumnList.Items.ToList().IndexOf(item);
                        string fn = item.ExpressionString;
                        // Matches both "t.*" and a plain "*"; a star without a data source cannot
                        // be expanded, so it is skipped.
                        if (fn.Contains(".*") | fn.Equals("*"))
                        {
                            //ignore it
                            if (item.ExpressionDatasource == null)
                                continue;

                            foreach (DBColumn dbc in GetColumnsFromDataSource(item.ExpressionDatasource))
                            {
                                // Each expanded column keeps the star item's aggregate string and
                                // has a path of only its own table.
                                var si = new SelectItem(dbc, new IDBTable[] { dbc.Table });
                                si.DBAggregate = item.AggregateString;
                                retval2.Add(si);
                            }
                        }
                        else
                        {
                            DBColumn dBColumn = GetColumn(item);
                            if (dBColumn != null)
                            {
                                var t = new List<IDBTable>();
                                t.Add(dBColumn.Table);
                                if (!string.IsNullOrWhiteSpace(dBColumn.Table.Name))
                                {
                                    // If the column's table is known to the metadata but is not a
                                    // data source of this query, it is reached through a
                                    // relationship. In that case the first FROM table is put in
                                    // front of the path, but only when the model has a
                                    // relationship from that table to the metadata table, with
                                    // names compared ignoring case.
                                    var tableDefinition = ActiveQueryBuilderHelper.GetTableDefintionFromDbTable(new QueryBuilderContext(this._connection, queryBuilder), dBColumn.Table, false);
                                    if (tableDefinition.DataSource == null && tableDefinition.MetadataTable != null)
                                    {
                                        var fromTable = this.GetFromTableFromCommandText(queryBuilder);
                                        if (fromTable != null)
                                        {
                                            if (this.Relationships.FirstOrDefault(r => r.FromObjectName.Equals(fromTable.TableName, StringComparison.OrdinalIgnoreCase) && r.ToObjectName.Equals(tableDefinition.MetadataTable.Name, StringComparison.OrdinalIgnoreCase)) != null)
                                            {
                                                t.Insert(0, fromTable);
                                            }
                                        }
                                    }
                                }
                                var si = new SelectItem(dBColumn, t);
                                si.DBAggregate = item.AggregateString;
                                retval2.Add(si);
                            }
                            else if (((UnionGroup)queryBuilder.Query).Count > 1)
                            {

                                // Part 0 is the first SELECT, already tried, so the search starts
                                // at part 1; the first part whose item at the same position
                                // resolves wins, and it is added without an aggregate.
                                var ucc = checked(((UnionGroup)queryBuilder.Query).Count - 1);
                                for (int c = 1; c <= ucc; c = checked(c + 1))
                                {
                                    if (((UnionGroup)queryBuilder.Query)[c] is UnionSubQuery)
                                    {
                                        item = ((UnionSubQuery)((UnionGroup)queryBuilder.Query)[c]).QueryColumnList[itemIndex];
                                        dBColumn = GetColumn(item);
                                        if (dBColumn != null)
                                        {
                                            SelectItem si = new SelectItem(dBColumn, new IDBTable[] { dBColumn.Table });
                                            retval2.Add(si);
                                            break;
                                        }
                                    }
                                }

                            }
                        }
                    }
                }
                catch (Exception ex)
                {

                    throw new ArgumentException("Unable to select columns.", ex);
                }
                retval = retval2;
            }
            else
            {
                retval = retval2;
            }
            return retval;
        }

        /// <summary>
        /// The table is resolved once, and each metadata field of the data source becomes a column
        /// with its name and alternate name bound to that table, which can be null if the source is
        /// not in the model.
        /// </summary>
        private IList<DBColumn> GetColumnsFromDataSource(DataSource dataSource)
        {
            List<DBColumn> retval = new List<DBColumn>();
            var dbt = GetTable(dataSource);
            foreach (var f in ActiveQueryBuilderHelper.GetMetadataFieldsFromDataSourceObject(dataSource))
            {
                retval.Add(new DBColumn(f.Name, f.AltName, dbt));
            }
            return retval;
        }

        /// <summary>
        /// Returns the sort items of the first SELECT in ORDER BY position order.
        /// </summary>
        public ICollection<SortItem> GetSortItemsFromCommandText(string text)
        {
            CheckConnection();
            ICollection<SortItem> retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetSortItemsFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Keys results by each item's SortOrder so the returned values come out in sort position
        /// order; two items with the same SortOrder make Add throw. Items without a data source or
        /// without sorting are skipped.
        /// </summary>
        public ICollection<SortItem> GetSortItemsFromCommandText(QueryBuilder queryBuilder)
        {
            CheckConnection();
            SortedDictionary<int, SortItem> results = new SortedDictionary<int, SortItem>();
            var fcc = checked(((SubQuery)queryBuilder.Query).FirstSelect().QueryColumnList.Count - 1);
            for (int i = 0; i <= fcc; i = checked(i + 1))
            {
                QueryColumnListItem csi = ((SubQuery)queryBuilder.Query).FirstSelect().QueryColumnList[i];
                CriteriaItemManager ci = new CriteriaItemManager(csi, _connection.DataProvider.CaseSensitive);
                DataSource ds = ci.DataSource;
                if (ds != null)
                {
                    if (csi.SortType != ItemSortType.None)
                    {
                        string schemaName = null;
                        string tableName = null;
                        if (ds.MetadataObject != null)
                        {
                            schemaName = ds.MetadataObject.SchemaName();
                            tableName = ds.MetadataObject.ShortName();
                        }
                        string tableAlias = ds.Alias;
                        // The schema and name stay null for unbound sources, and in that case the
                        // lookup below falls back to the heuristic GetColumn.
                        DBTable dBTable = GetTable(schemaName, tableName, tableAlias);

                        string fieldName = ci.GetFieldName();
                        string alias = csi.AliasString;
                        DBColumn dBColumn;
                        if (dBTable == null)
                        {
                            dBColumn = GetColumn(csi);
                        }
                        else
                        {
                            dBColumn = dBTable.GetColumn(fieldName, alias, CaseSensitive);
                        }
                        string sortDirection;
                        // Any sort type other than ascending gives "Desc".
                        switch (csi.SortType)
                        {
                            case ItemSortType.None:
                            case ItemSortType.Asc:
                                sortDirection = "Asc";
                                break;
                            default:
                                sortDirection = "Desc";
                                break;
                        }
                        if (dBColumn != null)
                        {
                            SortItem item = new SortItem(dBColumn, new IDBTable[] { dBColumn.Table }, sortDirection);
                            results.Add(csi.SortOrder, item);
                        }
                    }
                }
            }
            return results.Values;
        }
        /// <summary>
        /// Returns a filter item for each column of the first SELECT that has a condition.
        /// </summary>
        public ICollection<FilterItem> GetFilterItemsFromCommandText(string text)
        {
            CheckConnection();
            ICollection<FilterItem> retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetFilterItemsFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Items with at least one condition string become filter items. Unresolved items use the
        /// same UNION fallback as the select items, matched by position in the full column list.
        /// Failures are wrapped in an ArgumentException.
        /// </summary>
        public ICollection<FilterItem> GetFilterItemsFromCommandText(QueryBuilder queryBuilder)
        {
            CheckConnection();
            FilterItemCollection retval = new FilterItemCollection();

            try
            {
                var qlret = ((SubQuery)queryBuilder.Query).FirstSelect().QueryColumnList.Items.Where(item => item.ConditionStrings.Count > 0);
                var qtc = checked(qlret.Count() - 1);
                for (int i = 0; i <= qtc; i = checked(i + 1))
                {
                    var item = qlret.ElementAtOrDefault(i);
                    var itemIndex = ((SubQuery)queryBuilder.Query).FirstSelect().QueryColumnList.Items.ToList().IndexOf(item);
                    DBColumn col = GetColumn(item);
                    if (col != null)
                    {
                        var fi = new FilterItem(col, new IDBTable[] { col.Table });
                        retval.Add(fi);
                    }
                    else if (((UnionGroup)queryBuilder.Query).Count > 1)
                    {
                        var ucc = checked(((UnionGroup)queryBuilder.Query).Count - 1);
                        for (int c = 1; c <= ucc; c = checked(c + 1))
                        {
                            if (((UnionGroup)queryBuilder.Query)[c] is UnionSubQuery)
                            {
                                item = ((UnionSubQuery)((UnionGroup)queryBuilder.Query)[c]).QueryColumnList[itemIndex];
                                col = GetColumn(item);
                                if (col != null)
                                {
                                    var fic = new FilterItem(col, new IDBTable[] { col.Table });
                                    retval.Add(fic);
                                    break;
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                throw new ArgumentException("Unable to Filter columns.", ex);
            }
            return retval;
        }

        /// <summary>
        /// Returns filter items for parameter comparisons in the inner-join conditions of the first
        /// SELECT.
        /// </summary>
        public ICollection<FilterItem> GetJoinFilterItemsFromCommandText(string text)
        {
            CheckConnection();
            ICollection<FilterItem> retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetJoinFilterItemsFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Only links that are inner on both sides are read. A link's condition is either one
        /// binary comparison or a list whose binary items are each checked, so one link can yield
        /// several filter items.
        /// </summary>
        public ICollection<FilterItem> GetJoinFilterItemsFromCommandText(QueryBuilder queryBuilder)
        {
            CheckConnection();
            FilterItemCollection retval = new FilterItemCollection();
            foreach (var fcLink in ((SubQuery)queryBuilder.Query).FirstSelect().FromClause.Links)
            {
                if (fcLink.LeftType == LinkSideType.Inner && fcLink.RightType == LinkSideType.Inner)
                {
                    if (fcLink.LinkExpression is SQLExpressionOperatorBinary)
                    {
                        FilterItem fic = GetFilterItemFromExpression((SQLExpressionOperatorBinary)fcLink.LinkExpression);
                        if (fic != null)
                        {
                            retval.Add(fic);
                        }
                    }
                    else if (fcLink.LinkExpression is SQLExpressionItemWithList)
                    {
                        foreach (var sqlExpr in ((SQLExpressionItemWithList)fcLink.LinkExpression).Items)
                        {
                            if (sqlExpr is SQLExpressionOperatorBinary)
                            {
                                FilterItem fic = GetFilterItemFromExpression((SQLExpressionOperatorBinary)sqlExpr);
                                if (fic != null)
                                {
                                    retval.Add(fic);
                                }
                            }
                        }
                    }
                }
            }

            return retval;
        }

        /// <summary>
        /// Accepts "parameter op column" or "column op parameter" and returns a filter item on the
        /// column; any other shape, or a column that does not resolve, gives null.
        /// </summary>
        private FilterItem GetFilterItemFromExpression(SQLExpressionOperatorBinary expression)
        {
            if (expression.LExpression is SQLExpressionParameter & expression.RExpression is SQLExpressionColumn)
            {
                DBColumn col = GetColumn(((SQLExpressionColumn)expression.RExpression).Column);
                if (col != null)
                {
                    FilterItem fi = new FilterItem(col, new IDBTable[] { col.Table });
                    return fi;
                }
            }
            else if (((SQLExpressionExpressionItem)expression).LExpression is SQLExpressionColumn & expression.RExpression is SQLExpressionParameter)
            {
                DBColumn col = GetColumn(((SQLExpressionColumn)((SQLExpressionExpressionItem)expression).LExpression).Column);
                if (col != null)
                {
                    FilterItem fi = new FilterItem(col, new IDBTable[] { col.Table });
                    return fi;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the relationships implied by the join links of the first SELECT, using the
        /// model's own relationship where one matches.
        /// </summary>
        public IList<Relationship> GetRelationshipsFromCommandText(string text)
        {
            CheckConnection();
            IList<Relationship> retval;
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                var queryBuilder = ActiveQueryBuilderHelper.GetQueryBuilder(_connection);
                ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(queryBuilder, text);
                retval = GetRelationshipsFromCommandText(queryBuilder);
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
            return retval;
        }

        /// <summary>
        /// Builds a relationship from a join link. A new GUID keeps each generated name unique. The
        /// type is "1..1" only when both sides are One, and "1..n" otherwise. Visibility is copied
        /// from the target table when it resolves under DefaultSchema and the right alias.
        /// </summary>
        private Relationship CreateRelationship(Link link)
        {
            RelationshipInfo ri = new RelationshipInfo();
            ri.SetParent(this);
            ri.Name = System.Guid.NewGuid().ToString();
            ri.DisplayName = link.RightDatasource.Alias;
            ri.FromObjectName = link.LeftDatasource.NameInQuery;
            ri.ToObjectName = link.RightDatasource.NameInQuery;
            if (link.LeftCardinality == LinkCardinality.One && link.RightCardinality == LinkCardinality.One)
            {
                ri.Type = "1..1";
            }
            else
            {
                ri.Type = "1..n";
            }
            var dBTable = GetTable(DefaultSchema, ri.ToObjectName, ri.DisplayName);
            if (dBTable != null)
                ri.Visible = dBTable.Visible;
            Relationship retval = new Relationship(ri);
            retval.IsFromDatabase = true;
            retval.FromObjectName = link.LeftDatasource.NameInQuery;
            retval.ToObjectName = link.RightDatasource.NameInQuery;
            return retval;
        }
        /// <summary>
        /// Groups consecutive links with the same left and right data sources into one relationship
        /// with several column pairs. For example, links A.x=B.x, A.y=B.y and B.z=C.z give A→B on
        /// (x, y) and B→C on (z). A link without fields ends the current group, and a group whose
        /// tables do not resolve is dropped.
        /// </summary>
        public IList<Relationship> GetRelationshipsFromCommandText(QueryBuilder queryBuilder)
        {
            List<Relationship> retval = new List<Relationship>();
            Relationship rel = null;
            StringComparison cs = StringHelper.GetOrdinalComparison(CaseSensitive);
            foreach (var link in ((SubQuery)queryBuilder.Query).FirstSelect().FromClause.Links)
            {
                if (link.LeftField != null && link.RightField != null)
                {
                    // A new relationship starts when there is none in progress or when either
                    // endpoint name differs under the model's case rule; otherwise the link's
                    // columns extend the current one.
                    if (rel == null || (!rel.FromObjectName.Equals(link.LeftDatasource.NameInQuery, cs) || !rel.ToObjectName.Equals(link.RightDatasource.NameInQuery, cs)))
                    {
                        if (rel != null)
                            retval.Add(rel);
                        rel = this.CreateRelationship(link);
                        var fromTable = rel.GetFromDBTable();
                        var toTable = rel.GetToDBTable();
                        if (fromTable != null && toTable != null)
                        {
                            rel.FromDBColumns.Add(new DBColumn(link.LeftField, null, rel.GetFromDBTable()), true);
                            rel.ToDBColumns.Add(new DBColumn(link.RightField, null, rel.GetToDBTable()), true);
                        }
                        else
                            rel = null;
                    }
                    else
                    {
                        rel.FromDBColumns.Add(new DBColumn(link.LeftField, null, rel.GetFromDBTable()), true);
                        rel.ToDBColumns.Add(new DBColumn(link.RightField, null, rel.GetToDBTable()), true);
                    }
                }
                else
                    rel = null;
            }
            if (rel != null)
                retval.Add(rel);

            // Each derived relationship is replaced by a model relationship with the same tables
            // and columns; the loop does not break, so the last match in the collection is the one
            // kept.
            var utc = checked(retval.Count - 1);
            for (int i = 0; i <= utc; i = checked(i + 1))
            {
                var fromRel = retval[i];
                foreach (var toRel in this.Relationships)
                {
                    if (fromRel.IsBetweenSameTables(toRel) && fromRel.IsBetweenSameColumns(toRel))
                    {
                        retval.RemoveAt(i);
                        retval.Insert(i, toRel);

                    }
                }
            }

            return retval;
        }

        /// <summary>
        /// Loads database metadata and columns for every table once, under the wait handle. The
        /// mode is set to Full before the loop, so any later call returns at once, even if this one
        /// threw part way through.
        /// </summary>
        public void FullyLoad()
        {
            try
            {
                QueryBuilderWaitHandle.WaitOne();
                if ((this.LoadedMode != ModelLoadMode.Full))
                {
                    this.LoadedMode = ModelLoadMode.Full;
                    // The ticks of the current UTC time, shifted by the connection number in days,
                    // are reduced modulo Int32.MaxValue, which keeps the result in int range and
                    // non-negative.
                    int modelNumber = (int)((DateTime.UtcNow.AddDays(this.Connection.ConnectionNo).Ticks) % Int32.MaxValue);
                    // OrderBy on a bool puts physical tables (false) before virtual ones.
                    foreach (var dbTable in this.DBTables.OrderBy(dbt => dbt.IsVirtualTable))
                    {
                        ActiveQueryBuilderHelper.BuildMetadataTable(this.Connection.GetQueryBuilder(), dbTable, this.Connection, MetadataLoadType.LoadFromDataBase | MetadataLoadType.LoadFromODBC, modelNumber);
                        dbTable.LoadDBColumns();
                    }
                }
            }
            finally
            {
                QueryBuilderWaitHandle.Set();
            }
        }

        /// <summary>
        /// Reads tables at the top level of the builder's metadata and under each database's
        /// schemas. Each table's one-cardinality foreign keys are added as relationships first, and
        /// all tables are then added in one AddRange; a null builder adds nothing.
        /// </summary>
        internal void LoadFromQueryBuilder(QueryBuilder queryBuilder, bool makeVisible)
        {
            List<DBTable> dbTables = new List<DBTable>();
            if (queryBuilder != null)
            {
                foreach (MetadataObject item in queryBuilder.MetadataContainer.Items.Tables)
                {
                    LoadObjectRelationships(item);
                    dbTables.Add(getTableFromMetaDataObject(item, makeVisible));
                }
                foreach (MetadataNamespace dbitem in queryBuilder.MetadataContainer.Items.Databases)
                {
                    foreach (MetadataNamespace smitem in dbitem.Items.Schemas)
                    {
                        foreach (MetadataObject item in smitem.Items.Tables)
                        {
                            LoadObjectRelationships(item);
                            dbTables.Add(getTableFromMetaDataObject(item, makeVisible));
                        }

                    }
                }
            }
            this.DBTables.AddRange(dbTables, true);
        }
        #endregion

        #region Support Methods

        /// <summary>
        /// Builds an ad-hoc table with no expression.
        /// </summary>
        public DBTable CreateDBTable(string name, IEnumerable<string> fieldNames)
        {

            return CreateDBTable(name, fieldNames, null);
        }

        /// <summary>
        /// Builds a hidden ad-hoc table whose alias equals its name, with one column info per field
        /// name in order; a non-null expression is stored as the table's expression text.
        /// </summary>
        public DBTable CreateDBTable(string name, IEnumerable<string> fieldNames, string expression)
        {
            DBTableInfo dbti = new DBTableInfo();
            dbti.Name = name;
            dbti.Alias = name;
            dbti.SetParent(this);
            // Visible is kept as an XML boolean string, so false is written through XmlConvert.
            dbti.Visible = XmlConvert.ToString(false);
            var cols = new List<DBColumnInfo>();
            foreach (var fn in fieldNames)
            {
                DBColumnInfo dbc = new DBColumnInfo();
                dbc.Name = fn;
                dbc.SetParent(dbti);
                cols.Add(dbc);
            }
            dbti.DBColumnInfos = cols.ToArray();
            if (expression != null)
                dbti.Expression = new ExpressionInfo() { Text = expression };
            DBTable retval = new DBTable(dbti);
            retval.SetParent(this);
            return retval;
        }

        public bool Exists(string schema, string tableName)
        {
            // Looks the table up under the model's case rule.
            return DBTables[schema, tableName, CaseSensitive] != null ? true : false;
        }

        /// <summary>
        /// True only when the table exists and its column indexer finds the name.
        /// </summary>
        public bool Exists(string schema, string tableName, string columnName)
        {
            var dbt = DBTables[schema, tableName, CaseSensitive];
            DBColumn dbc = null;
            if (dbt != null)
                dbc = dbt.DBColumns[columnName];
            return dbc != null ? true : false;
        }

        /// <summary>
        /// The table must exist, because the lookup result is dereferenced directly.
        /// </summary>
        public string GetAlias(string schema, string tableName)
        {
            return GetTable(schema, tableName).Alias;
        }

        /// <summary>
        /// Compares qualified names with the model's case rule and DefaultSchema. When no table
        /// matches or its alias is empty, the input is returned unchanged, so "sales.orders" with
        /// no match comes back as "sales.orders".
        /// </summary>
        public string GetAlias(string qualifiedTableName)
        {
            string result = "";
            var table = DBTables[qualifiedTableName, new TableNameStringComparer(this.CaseSensitive, DefaultSchema)];
            if (table != null)
                result = table.Alias;
            if (result == "")
                result = qualifiedTableName;
            return result;
        }

        /// <summary>
        /// Returns an empty string when the column is not found; the table itself must exist.
        /// </summary>
        public string GetAlias(string schema, string tableName, string columnName)
        {
            string retval = "";
            var column = GetTable(schema, tableName).GetColumn(columnName, this.CaseSensitive);
            if (column != null)
                retval = column.Alias;
            return retval;
        }

        public DBTable GetTable(string schemaName, string tableName)
        {
            return GetTable(schemaName, tableName, null, null, null);
        }

        public DBTable GetTable(string schemaName, string tableName, string tableAlias)
        {
            return GetTable(schemaName, tableName, tableAlias, null, null);
        }
        public DBTable GetTable(string schemaName, string tableName, string tableAlias, string expression)
        {
            return GetTable(schemaName, tableName, tableAlias, null, expression);
        }

        internal DBTable GetTable(string schemaName, string tableName, DataSource datasource)
        {
            return GetTable(schemaName, tableName, datasource.Alias, datasource);
        }
        internal DBTable GetTable(string schemaName, string tableName, string tableAlias, DataSource datasource)
        {
            return GetTable(schemaName, tableName, tableAlias, datasource, null);
        }

        /// <summary>
        /// Central lookup. An exact match on schema, name and alias returns the stored instance
        /// itself when neither a data source nor an expression is given, and otherwise a new copy
        /// carrying the alias or an ad-hoc table with the expression. Without an exact match, it
        /// tries virtual tables, then schema plus name, then schema plus alias, then the name
        /// alone.
        /// </summary>
        internal DBTable GetTable(string schemaName, string tableName, string tableAlias, DataSource datasource, string expression)
        {
            CheckConnection();
            DBTable retval = null;
            DBTable dt = DBTables[schemaName, tableName, tableAlias];
            if (dt != null)
            {
                if (datasource == null & expression == null)
                {
                    // Callers that pass neither a data source nor an expression get the stored
                    // table, so changes to it affect the model.
                    retval = dt;
                }
                else
                {
                    if (expression == null)
                        retval = new DBTable(dt, tableAlias);
                    else
                        retval = CreateDBTable(tableAlias, dt.DBColumns.Select(c => c.Name), expression);
                    retval.SetParent(this);
                }
            }
            else
            {
                // Virtual tables are tried first by a "schema.table" expression, then by the given
                // expression, both matched on the alias.
                retval = GetVirtualTable(schemaName, tableName, tableAlias);
                if (retval == null)
                    retval = GetVirtualTable(expression, tableAlias);
                if (retval == null)
                {
                    if (dt == null)
                        dt = DBTables[schemaName, tableName, this.CaseSensitive];
                    if (dt == null && !string.IsNullOrWhiteSpace(tableAlias))
                        dt = DBTables[schemaName, tableAlias, this.CaseSensitive];
                    if (dt == null)
                        dt = DBTables[tableName, this.CaseSensitive];
                    if (dt != null)
                    {
                        if (expression == null)
                            retval = new DBTable(dt, tableAlias);
                        else
                            retval = CreateDBTable(tableAlias, dt.DBColumns.Select(c => c.Name), expression);
                        retval.SetParent(this);
                    }
                }
            }
            return retval;

        }

        /// <summary>
        /// Finds a virtual table whose name equals the alias and whose expression text equals
        /// schema + "." + table. A null schema concatenates as empty, so for table "orders" the
        /// text must be ".orders". It returns a copy parented to this model.
        /// </summary>
        internal DBTable GetVirtualTable(string schemaName, string tableName, string tableAlias)
        {
            var comparison = this.CaseSensitive == false ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            DBTable retval = null;
            var foundItem = this.DBTables.Where(item => item.IsVirtualTable && item.Name.Equals(tableAlias, comparison) && item.Expression.Text.Equals(schemaName + "." + tableName, comparison)).FirstOrDefault();
            if (foundItem != null)
            {
                retval = new DBTable(foundItem);
                retval.SetParent(this);
            }
            return retval;
        }

        /// <summary>
        /// Finds a virtual table by alias and exact expression text; a null expression never
        /// matches, because string.Equals with a null value returns false.
        /// </summary>
        internal DBTable GetVirtualTable(string expression, string tableAlias)
        {
            var comparison = this.CaseSensitive == false ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            DBTable retval = null;
            var foundItem = this.DBTables.Where(item => item.IsVirtualTable && item.Name.Equals(tableAlias, comparison) && item.Expression.Text.Equals(expression, comparison)).FirstOrDefault();
            if (foundItem != null)
            {
                retval = new DBTable(foundItem);
                retval.SetParent(this);
            }
            return retval;
        }
        /// <summary>
        /// Folds another model into this one. Tables replace existing ones with the same name,
        /// except extension tables that already exist, which are merged into the existing table.
        /// Relationships go through AddOrReplaceRelationship and constants are added. The other
        /// model's schema is used only when this one has none.
        /// </summary>
        public void MergeWith(IDBModel model)
        {
            if (model == null)
                throw new ArgumentNullException("model");
            if (model.DBTables != null)
            {
                foreach (IDBTable item in model.DBTables)
                {
                    if (item is DBTable)
                    {
                        AddOrReplaceDBTable((DBTable)item);
                    }
                    else
                    {
                        if (model.Extension | item.Extension)
                        {
                            if (DBTables[item.Name] != null)
                            {
                                DBTables[item.Name].MergeWith(item, true);
                                continue; // We never want to add this particular table - So we will stop here.
                            }
                        }
                        AddOrReplaceDBTable(new DBTable(item));
                    }
                }
            }
            if (model.Relationships != null)
            {
                foreach (IRelationship item in model.Relationships)
                {
                    AddOrReplaceRelationship(item);
                }
            }
            if (model.DBConstants != null)
            {
                foreach (IDBConstant item in model.DBConstants)
                {
                    if (item is DBConstant)
                    {
                        DBConstants.Add((DBConstant)item, true);
                    }
                    else
                    {
                        DBConstants.Add(new DBConstant(item), true);
                    }
                }
            }
            if (string.IsNullOrWhiteSpace(DefaultSchema))
                DefaultSchema = model.DefaultSchema;
        }

        /// <summary>
        /// Builds a database-sourced relationship from a foreign key. Its columns are unparented
        /// infos in the key's field order. The type is "1..1" for One cardinality and "1..n"
        /// otherwise.
        /// </summary>
        internal Relationship CreateRelationship(MetadataForeignKey metadataKey)
        {

            RelationshipInfo info = new RelationshipInfo();
            info.SetParent(this);
            info.Name = metadataKey.Name;
            info.DisplayName = metadataKey.ReferencedObject.Name;
            info.FromObjectName = metadataKey.Object.Name;
            info.ToObjectName = metadataKey.ReferencedObject.Name;
            info.FromDBColumns = GetDBColumnsFromMetadataNamesList(metadataKey.Fields);
            info.ToDBColumns = GetDBColumnsFromMetadataNamesList(metadataKey.ReferencedFields);
            if (metadataKey.Cardinality == MetadataForeignKeyCardinality.One)
                info.Type = "1..1";
            else
                info.Type = "1..n";
            Relationship retval = new Relationship(info);
            retval.IsFromDatabase = true;
            return retval;
        }

        /// <summary>
        /// Depth-first search for a path of tables from rootTable to the table with the given
        /// alias, bounded by maxIterations. Relationships are checked first: a display name equal
        /// to the alias, or an empty display name whose target alias matches. For example, with
        /// Orders→Customers shown as "cust" and Customers→Country shown as "c", a search for "c"
        /// with a limit of 1 returns [Orders, Customers, Country].
        /// </summary>
        public ICollection<DBTable> GetTablePath(DBTable rootTable, string commandText, string tableAlias, int maxIterations)
        {
            var rl = rootTable.GetRelationships().FirstOrDefault(r => string.Compare(r.DisplayName, tableAlias, false) == 0 || (string.IsNullOrEmpty(r.DisplayName) && r.GetToDBTable() != null && string.Compare(r.GetToDBTable().Alias, tableAlias, false) == 0));
            if (rl == null)
            {
                if (maxIterations > 0)
                {
                    foreach (Relationship r in rootTable.GetRelationships())
                    {
                        if (r.GetToDBTable() == null)
                            continue;
                        // Recursive calls pass null command text, so query tables are only
                        // considered at the top level of the search.
                        var aa = GetTablePath(r.GetToDBTable(), null, tableAlias, checked(maxIterations - 1));
                        if (aa != null)
                        {
                            var newDBTable = new List<DBTable>(new DBTable[] { rootTable });
                            newDBTable.AddRange(aa);
                            return newDBTable;
                        }

                    }
                }

                if (!ReferenceEquals(commandText, null))
                {
                    // Skips the first FROM item and pairs the root directly with any query table
                    // whose alias matches; it does not check whether a relationship joins them.
                    foreach (DBTable t in GetTablesFromCommandText(commandText, 1))
                    {
                        if (string.Compare(t.Alias, tableAlias, false) == 0)
                        {
                            return new DBTable[] { rootTable, t };
                        }
                        if (maxIterations > 0)
                        {
                            var aa = GetTablePath(t, null, tableAlias, checked(maxIterations - 1));
                            if (aa != null)
                            {
                                var newDBTable = new List<DBTable>(new DBTable[] { rootTable });
                                newDBTable.AddRange(aa);
                                return newDBTable;
                            }
                        }
                    }
                }
                return null;
            }
            else
                return new DBTable[] { rootTable, rl.GetToDBTable() };
        }

        /// <summary>
        /// Only foreign keys with One cardinality become relationships.
        /// </summary>
        private void LoadObjectRelationships(MetadataObject queryBuilderObject)
        {
            foreach (MetadataForeignKey key in queryBuilderObject.Items.ForeignKeys)
            {
                if (key.Cardinality == MetadataForeignKeyCardinality.One)
                {
                    Relationship item = this.CreateRelationship(key);
                    this.Relationships.Add(item, true);
                }
            }
        }

        /// <summary>
        /// Builds a table bound to its metadata object, with the schema and short name taken from
        /// that object and visibility as an XML boolean string.
        /// </summary>
        private DBTable getTableFromMetaDataObject(MetadataObject item, bool makeVisible)
        {
            DBTableInfo dBTableInfo = new DBTableInfo();
            dBTableInfo.Schema = item.SchemaName();
            dBTableInfo.Name = item.ShortName();
            dBTableInfo.SetParent(this);
            dBTableInfo.Visible = XmlConvert.ToString(makeVisible);
            return new DBTable(dBTableInfo, item);
        }
        #endregion

        #region Private/Internal Methods

        /// <summary>
        /// Replaces any existing table that matches the item. Virtual tables are matched with an
        /// empty schema, and names are compared ignoring case, with a fallback to the name alone.
        /// The new copy keeps the old table's metadata object. In Hidden mode the item's
        /// relationships are removed first.
        /// </summary>
        void AddOrReplaceDBTable(DBTable item)
        {
            bool ignoreCase = true;
            var nextTable = DBTables[!item.IsVirtualTable ? item.Schema : string.Empty, item.TableName, ignoreCase];
            if (nextTable == null)
                nextTable = DBTables[item.Name, ignoreCase];
            //Check to see if hidden then remove relationships.
            if (LoadedMode == ModelLoadMode.Hidden)
                Relationships.RemoveByTableName(item.Name, ignoreCase);
            DBTable dbTable = new DBTable(item);
            if(nextTable != null)
            {
                dbTable.MetaDataObject = nextTable.MetaDataObject;
                // Removes matches repeatedly, because the collection may hold more than one table
                // with the same schema and name; after the first removal, only schema-plus-name
                // matches are looked for.
                while (nextTable != null)
                {
                    DBTables.Remove(nextTable);
                    nextTable = DBTables[!item.IsVirtualTable ? item.Schema : string.Empty, item.TableName, ignoreCase];
                }
            }
            DBTables.Add(dbTable, true);
        }

        /// <summary>
        /// Removes a relationship with the same name, ignoring case. If there was none, it removes
        /// database-derived relationships between the same objects instead. An incoming database
        /// relationship removes them only when both column lists match in count and in names,
        /// pairwise and case-sensitively. It then adds a copy of the item.
        /// </summary>
        private void AddOrReplaceRelationship(IRelationship item)
        {
            const bool ignoreCase = true;
            if (!Relationships.Remove(item.Name, ignoreCase))
            {
                var rc = Relationships.Count - 1;
                // Iterates backwards so that removing an entry does not shift the indexes not yet
                // visited.
                for (int i = rc; i >= 0; i += -1)
                {
                    Relationship r = Relationships[i];
                    if (r.IsFromDatabase && 0 == string.Compare(r.FromObjectName, item.FromObjectName, false) && 0 == string.Compare(r.ToObjectName, item.ToObjectName, false))
                    {
                        bool areDupes = true;
                        if (item is Relationship && ((Relationship)item).IsFromDatabase)
                        {
                            areDupes = r.FromDBColumns.Count == item.FromDBColumns.Count() && r.ToDBColumns.Count == item.ToDBColumns.Count();
                            if (areDupes)
                            {
                                var fromDBC = r.FromDBColumns.Count - 1;
                                for (int ci = 0; ci <= fromDBC; ci = checked(ci + 1))
                                {
                                    areDupes &= (0 == string.Compare(r.FromDBColumns[ci].Name, item.FromDBColumns[ci].Name, false));
                                }
                                var toDBC = r.ToDBColumns.Count - 1;
                                for (int ci = 0; ci <= toDBC; ci = checked(ci + 1))
                                {
                                    areDupes &= (0 == string.Compare(r.ToDBColumns[ci].Name, item.ToDBColumns[ci].Name, false));
                                }
                            }
                        }
                        if (areDupes)
                            Relationships.Remove(r);
                    }
                }
            }
            Relationship newRelation = new Relationship(item);
            Relationships.Add(newRelation, true);
        }

        /// <summary>
        /// Guard for methods that need the connection's query builder or data provider.
        /// </summary>
        private void CheckConnection()
        {
            if (_connection == null)
                throw new ArgumentException("Connection not set.");
        }

        /// <summary>
        /// Loads relationships in display-name order. Names are compared with the model's case rule
        /// only when a connection exists, and without one they are compared ignoring case. A
        /// repeated name stops loading with an InvalidOperationException that names the display
        /// name, or the name when the display name is blank.
        /// </summary>
        private void LoadRelationshipsFromModelInfo(RelationshipCollection relationships)
        {
            if (_DBModel.Relationships != null)
            {
                foreach (IRelationship item in _DBModel.Relationships.OrderBy(rel => rel.DisplayName))
                {
                    Relationship rel = new Relationship(item);
                    var caseSensitive =  (this._connection != null) ? this.CaseSensitive : false;
                    if(relationships.Contains(rel.Name, caseSensitive))
                    {
                        string relationshipDisplayName = rel.GetDisplayName(false);
                        if(string.IsNullOrWhiteSpace(relationshipDisplayName))
                            relationshipDisplayName = rel.Name;
                        throw new InvalidOperationException("The relationship '" + relationshipDisplayName + "' cannot be loaded, as a relationship with the name '" + rel.Name + "' has already been loaded. Relationship names must be unique within the model." + Environment.NewLine + Environment.NewLine + "This error message will be displayed only once.");
                    }
                    relationships.Add(rel, true);
                }
            }
        }

        /// <summary>
        /// Turns a list of names into unparented column infos, keeping their order.
        /// </summary>
        private static DBColumnInfo[] GetDBColumnsFromMetadataNamesList(MetadataNameList items)
        {
            var retval = new List<DBColumnInfo>();
            foreach (string fn in items)
            {
                DBColumnInfo dbc = new DBColumnInfo();
                dbc.Name = fn;
                retval.Add(dbc);
            }
            return retval.ToArray();
        }
        #endregion

        #region IDBModel

        /// <summary>
        /// The IDBModel view exposes the same lazily built collections, so a model wrapping this
        /// one copies from them.
        /// </summary>
        string IDBModel.DefaultSchema
        {
            get { return this._defaultSchema; }
        }

        IEnumerable<IDBTable> IDBModel.DBTables
        {
            get { return this.DBTables; }
        }

        IEnumerable<IRelationship> IDBModel.Relationships
        {
            get { return this.Relationships; }
        }

        IEnumerable<IDBConstant> IDBModel.DBConstants
        {
            get { return this.DBConstants; }
        }
        #endregion

        #region ICloneable
        /// <summary>
        /// Routes the base class's object clone to the typed Clone.
        /// </summary>
        protected override object CloneAsObj()
        {
            return this.Clone();
        }

        /// <summary>
        /// The copy is built from this model as an IDBModel, so its tables, constants and
        /// relationships are rebuilt as new wrappers on first access. It shares this model's wait
        /// handle, and its connection is set afterwards because the copy constructor does not copy
        /// it.
        /// </summary>
        public DBModel Clone()
        {
            var retval = new DBModel(this);
            retval.Connection = this.Connection;
            return retval;
        }
        #endregion
    }

}
