/*
 * Describes how values for a parameter are looked up, either through a query or through named
 * database tables. Raw configuration sits in private fields set by the copy constructor and
 * exposed through explicit IParameterLookup members. The public Columns and UIColumns build cached
 * collections from these fields on first read, adding default header columns when there is no
 * query and no column list but tables are named. ResolvedLookupTables matches the primary
 * LookupTable and the LookupTables list against a connection's database model. Name falls back to
 * the parent when blank, and SupportsConnection defers to the parent when there is one.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Xml.Serialization;
using Fenmetia.Insight.Interfaces.Excel;

namespace Fenmetia.Insight.Configuration
{
    public class ParameterLookup : XDIFObjectBase, IParameterLookup
    {
        /// <summary>
        /// Header of the single default column in Columns, and of the second default column in
        /// UIColumns; ColumnAliasHeader heads the first.
        /// </summary>
        public const string ColumnNameHeader = "Field Name";
        public const string ColumnAliasHeader = "Name";

        private ColumnInfo[] _columnInfos;
        private ColumnInfo[] _uiColumnInfos;

        private bool _restrictParameterValue;
        /// <summary>
        /// Wenn True, wird die Tabbelle statt in einem DropDown in einem Dialog angezeigt.
        /// </summary>
        [XmlAttribute("RestrictParameterValue")]
        public bool RestrictParameterValue
        {
            // Returns false whenever there is no Query, whatever the stored flag holds.
            get
            {
                if (Query == null)
                {
                    return false;
                }
                return _restrictParameterValue;
            }
        }

        private string _allowQueryEditing;
        [XmlAttribute("AllowQueryEditing")]
        public string AllowQueryEditing
        {
            get
            {
                return _allowQueryEditing;
            }
        }

        private string _lookupTable;
        /// <summary>
        /// Specifies the name of the %primary% lookup table.  This
        /// is the DBTable to use in resolving DBColumnInfos that
        /// specify no Table name, and also the first DBTable to
        /// appear in the user interface parameter lookup admin.
        /// </summary>
        [XmlAttribute("LookupTable")]
        public string LookupTable
        {
            get
            {
                return _lookupTable;
            }
        }

        private string _lookupRelatedTables;
        /// <summary>
        /// Wenn dies zu True ausgewertet wird, werden auch die Tabellen mit einer 
        /// Beziehung zu den edefinierten berichtet. 
        /// </summary>
        [XmlAttribute("LookupRelatedTables")]
        string IParameterLookup.LookupRelatedTables
        {
            // Raw configured text; the public bool LookupRelatedTables below interprets it.
            get
            {
                return _lookupRelatedTables;
            }
        }

        public bool LookupRelatedTables
        {
            get
            {
                // A null, empty or whitespace setting counts as false; any other text is judged by
                // String_IsTrue.IsTrue.
                if (!string.IsNullOrWhiteSpace(_lookupRelatedTables))
                {
                    return String_IsTrue.IsTrue(_lookupRelatedTables);
                }
                return false;
            }
        }

        private DBTableInfo[] _lookupTables;
        [XmlArray("LookupTables")]
        [XmlArrayItem("LookupTable")]
        DBTableInfo[] IParameterLookup.LookupTables
        {
            get
            {
                return _lookupTables;
            }
        }

        /// <summary>
        /// Copies every configuration field from another lookup, including its parent. The arrays
        /// are shared by reference, not copied, and the cached column collections start empty, so
        /// they are rebuilt on first read.
        /// </summary>
        public ParameterLookup(IParameterLookup parameterLookup)
            : base(parameterLookup)
        {
            _columnInfos = parameterLookup.Columns;
            _uiColumnInfos = parameterLookup.UIColumns;
            _restrictParameterValue = parameterLookup.RestrictParameterValue;
            _allowQueryEditing = parameterLookup.AllowQueryEditing;
            _lookupTable = parameterLookup.LookupTable;
            _lookupRelatedTables = parameterLookup.LookupRelatedTables;
            _lookupTables = parameterLookup.LookupTables;
            SetParent(parameterLookup.Parent);
        }

        /// <summary>
        /// Builds a lookup from query text alone; the column and lookup-table fields stay at their
        /// defaults of null and false.
        /// </summary>
        public ParameterLookup(string queryText, ParameterCollection parameters, string connectionNo)
            : base(new Query(queryText))
        {
            Parameters = parameters;
            ConnectionNo = connectionNo;
        }

        /// <summary>
        /// Goes through the copy constructor, so the clone shares the column and table arrays with
        /// this instance and attaches to the same parent.
        /// </summary>
        public override XDIFObjectBase Clone()
        {
            ParameterLookup pl = new ParameterLookup(this);
            return pl;
        }

        public override string Name
        {
            get
            {
                // A blank name is filled from the owning Parameter on first read and stored, so
                // later reads return the stored copy even if the parent is renamed.
                if (string.IsNullOrWhiteSpace(base.Name))
                {
                    base.Name = ((Parameter)Parent).Name;
                }
                return base.Name;
            }
            set
            {
                base.Name = value;
            }
        }

        /// <summary>
        /// True when either the allowed query editing is true AND the base
        /// IsQueryEditingPossible is true.  If there is no query, false is 
        /// returned.  Also, if there are any datetime parameters in the
        /// query, false is returned.
        /// </summary>
        public override bool IsQueryEditPossible
        {
            get
            {
                bool test;
                // Only text that bool.TryParse reads as false blocks editing; null, empty or
                // unparsable text behaves like true. Example: "False" gives test=false and the
                // getter returns false, while null fails to parse and falls through to the query
                // check.
                if (!bool.TryParse(AllowQueryEditing, out test) || test)
                {
                    if (Query != null && Query.IsQueryEditPossible)
                    {
                        // Any DateTime parameter disables editing even when the query itself
                        // allows it.
                        return !Parameters.Any(p => p.DataType == DataType.DateTime);
                    }
                }
                return false;
            }
        }

        private NamedConfigurationNodeCollection<Column> _columnCollection;
        public NamedConfigurationNodeCollection<Column> Columns
        {
            get
            {
                // Built once on first read and reused afterwards.
                if (_columnCollection == null)
                {
                    _columnCollection = new NamedConfigurationNodeCollection<Column>();
                    ColumnInfo[] columnInfos = ((IParameterLookup)this).Columns;
                    if (columnInfos != null)
                    {
                        foreach (ColumnInfo ci in columnInfos)
                        {
                            _columnCollection.Add(new Column(ci), true);
                        }
                    }
                    else if (Query == null)
                    {
                        // With no query and no column list, a lookup that names tables gets one
                        // default 'Field Name' column; otherwise the collection stays empty.
                        if (((IParameterLookup)this).LookupTables != null
                                || !string.IsNullOrEmpty(_lookupTable))
                        {
                            _columnCollection.Add(new Column(new ColumnInfo { Name = ColumnNameHeader }), true);
                        }
                    }
                }
                return _columnCollection;
            }
        }

        private NamedConfigurationNodeCollection<Column> _uiColumnCollection;
        public NamedConfigurationNodeCollection<Column> UIColumns
        {
            get
            {
                if (_uiColumnCollection == null)
                {
                    _uiColumnCollection = new NamedConfigurationNodeCollection<Column>();
                    // Reads through the interface member, so when no UI columns are configured
                    // this list is built from the plain column array.
                    ColumnInfo[] uiColumnInfos = ((IParameterLookup)this).UIColumns;
                    if (uiColumnInfos != null)
                    {
                        foreach (ColumnInfo ci in uiColumnInfos)
                        {
                            _uiColumnCollection.Add(new Column(ci), true);
                        }
                    }
                    else if (Query == null)
                    {
                        // The default UI layout is two columns, 'Name' then 'Field Name', under
                        // the same no-query, tables-named condition as Columns.
                        if (((IParameterLookup)this).LookupTables != null
                                || !string.IsNullOrEmpty(_lookupTable))
                        {
                            _uiColumnCollection.Add(new Column(new ColumnInfo { Name = ColumnAliasHeader }), true);
                            _uiColumnCollection.Add(new Column(new ColumnInfo { Name = ColumnNameHeader }), true);
                        }
                    }
                }
                return _uiColumnCollection;
            }
        }

        ColumnInfo[] IParameterLookup.Columns
        {
            get
            {
                return _columnInfos;
            }
        }

        ColumnInfo[] IParameterLookup.UIColumns
        {
            get
            {
                // Falls back to the plain column array when no UI columns are configured; both may
                // be null.
                return _uiColumnInfos ?? ((IParameterLookup)this).Columns;
            }
        }

        /// <summary>
        /// Gibt da custume überschriebenen SupportsConnection statt die
        /// der überlagerten.
        /// 
        /// Und die prüft ob der Parent eine Connection entählt.
        /// </summary>
        /// <param name="connection"></param>
        public override bool SupportsConnection(Connection connection)
        {
            bool ret;
            // When a parent object exists, its answer is used in full; the base check runs only
            // for a lookup with no parent.
            var parent = GetParent<XDIFObjectBase>();
            if (parent != null)
            {
                ret = parent.SupportsConnection(connection);
            }
            else
            {
                ret = base.SupportsConnection(connection);
            }
            return ret;
        }

        /// <summary>
        /// Returns the complete collection of lookup tables for a given
        /// connection.  This includes the current table as well as the
        /// additional tables that can be browsed for their lookup values.
        /// </summary>
        public ICollection<DBTable> ResolvedLookupTables(ParameterCollection parameters, Connection connection)
        {
            DebugUtilities.Requires<ArgumentNullException>(parameters != null, "parameters IsNot Nothing");
            DebugUtilities.Requires<ArgumentNullException>(connection != null, "connection IsNot Nothing");
            var ret = new List<DBTable>();

            // The model may be null; then the primary table is skipped and configured tables are
            // added without merging.
            var model = connection.GetDBModel();

            if (!string.IsNullOrWhiteSpace(LookupTable) && model != null)
            {
                // Parameter tokens in the primary table name are replaced before the model lookup;
                // if the model returns null for that name, nothing is added.
                var t = model.DBTables[FormatStringManager.ReplaceParameterTokens(LookupTable, parameters, connection)];
                if (t != null)
                {
                    ret.Add(t);
                }
            }

            // Each configured table is added even when the model lacks it, and its name is used as
            // written, without token replacement. The list is not deduplicated, so a table that is
            // both primary and listed appears twice.
            DBTableInfo[] lookupTables = ((IParameterLookup)this).LookupTables;
            if (lookupTables != null)
            {
                foreach (var ti in lookupTables)
                {
                    // A fresh DBTable built from the configuration takes on the model table's
                    // details through MergeWith; the model's own table object does not go into the
                    // result.
                    var t = new DBTable(ti);
                    var dbTable = model != null ? model.DBTables[ti.Name] : null;
                    if (dbTable != null)
                    {
                        t.MergeWith(dbTable, false);
                    }
                    ret.Add(t);
                }
            }

            return ret;
        }


    }
}
