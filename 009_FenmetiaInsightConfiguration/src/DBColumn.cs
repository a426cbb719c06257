/*
 * Wraps a source column description and layers per-instance overrides on top of it, so each
 * display setting (alias, format string, aggregate, alignment, width, formula, expression, data
 * type) reads its own value first and falls back to the wrapped source. Constructors pick the
 * source: an existing column (clone or copy), a fresh DBColumnInfo holding only a name, or a
 * list-control column whose settings are merged in afterwards. Several getters copy the fallback
 * into their own field on first read, so later reads return that copied value. The alias indexer
 * can substitute parent-table tokens, and Order chooses between the source's column order and a
 * locally assigned order depending on how the instance was built.
 */
using Ionic.Zip;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Fenmetia.Insight.Interfaces.Excel;
using System;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml;
using ActiveDatabaseSoftware.ActiveQueryBuilder;

namespace Fenmetia.Insight.Configuration
{
    public partial class DBColumn : NamedConfigurationNode, IDBColumn
    {
        /// <summary>
        /// Alias recorded at construction time; unlike _alias, it is not changed by later merges or
        /// the Alias setter.
        /// </summary>
        private readonly string _originalAlias;
        /// <summary>
        /// Source column that every fallback getter reads; when it is itself a DBColumn, alias
        /// lookups delegate to it recursively.
        /// </summary>
        private IDBColumn _DBColumn;
        private string _alias;
        private string _formatString;

        public DBColumn(IColumn column)
            : this(column, DataType.Unknown)
        {
        }

        /// <summary>
        /// Chains to the name/alias constructor with no parent table, then attaches the list
        /// column's parent and copies its settings through MergeWith(IColumn), so the header text
        /// becomes the alias.
        /// </summary>
        public DBColumn(IColumn column, DataType dataType)
            : this(column.DataField, column.HeaderText, null)
        {
            SetParent(column.Parent);
            MergeWith(column);

            // DataType.Unknown means "keep whatever was derived", so only a concrete type
            // overrides it.
            if (dataType != DataType.Unknown)
            {
                DataType = dataType;
            }
            // Taken after the merge, so the original alias is the merged header text rather than
            // the data field name.
            _originalAlias = Alias;
        }

        /// <summary>
        /// Creates a new DBColumn, based on a DBColumn guideline
        /// </summary>
        public DBColumn(IDBColumn DBColumn, IDBTable parentTable)
            : base(DBColumn)
        {
            SetParent(parentTable);
            _DBColumn = DBColumn;
            _visibleStr = DBColumn.Visible;
            _url = DBColumn.Url;
            _applySourceFormat = DBColumn.ApplySourceFormat;
            // When the source is a full DBColumn, its resolved data type, original alias and
            // header/footer flags are copied; other overrides such as its alias or format string
            // stay reachable through the wrapped source instead.
            if (DBColumn is DBColumn)
            {
                DBColumn tmp = DBColumn as DBColumn;
                _dataType = tmp.DataType;
                _originalAlias = tmp.OriginalAlias;
                _ShowFooter = tmp.ShowFooter;
                _ShowHeader = tmp.ShowHeader;
            }
            else
            {
                // Here _alias is still null, so Alias falls through to the source's alias or, if
                // that is empty, its name.
                _originalAlias = Alias;
            }
        }

        /// <summary>
        /// The explicit alias becomes both the current and the original alias, replacing whatever
        /// the chained constructor recorded.
        /// </summary>
        public DBColumn(IDBColumn DBColumn, string alias, IDBTable parentTable)
            : this(DBColumn, parentTable)
        {
            _alias = alias;
            _originalAlias = alias;

            if (DBColumn is DBColumn)
            {
                _dataType = ((DBColumn)DBColumn).DataType;
            }
        }

        /// <summary>
        /// Builds a minimal source holding only the name, so fallbacks such as format string and
        /// aggregate come back empty or zero; these instances are marked as not from the XML model,
        /// which makes Order use the local order.
        /// </summary>
        public DBColumn(string name, string alias, IDBTable parentTable)
            : base(name)
        {
            _DBColumn = new DBColumnInfo();
            _DBColumn.Name = name;
            _alias = alias;
            _originalAlias = alias;
            _isFromXMLModel = false;
            SetParent(parentTable);
        }

        public DBColumn(string name, string alias, IDBTable parentTable, DataType dataType)
            : base(name)
        {
            _DBColumn = new DBColumnInfo();
            _DBColumn.Name = name;
            _alias = alias;
            _originalAlias = alias;
            _dataType = dataType;
            _isFromXMLModel = false;
            SetParent(parentTable);
        }

        /// <summary>
        /// Merges a source column into this one while keeping a custom alias: if this alias differs
        /// from its name but the incoming alias is just the incoming name, the current alias is
        /// saved and put back after the base merge.
        /// </summary>
        internal void MergeWith(IDBColumn item)
        {
            // Only a non-blank incoming format string replaces the local one, so a blank value
            // never erases an existing override.
            if (item.FormatString != null && !(string.IsNullOrWhiteSpace(item.FormatString)))
            {
                _formatString = item.FormatString;
            }
            string oldalias = null;
            if (Alias != Name && item.Alias == item.Name)
            {
                oldalias = this.Alias;
            }
            // A parent already set is kept; the incoming parent is used only when this column has
            // none.
            if (Parent is null)
            {
                SetParent(item.Parent);
            }
            base.MergeWith(item);
            if (!string.IsNullOrWhiteSpace(oldalias))
            {
                _alias = oldalias;
            }

            // ApplySourceFormat can only be switched on by a merge, never switched off.
            if (item.ApplySourceFormat)
            {
                _applySourceFormat = item.ApplySourceFormat;
            }
        }

        /// <summary>
        /// Copies every display setting from a list-control column, overwriting local values
        /// including with nulls or zeros, which then make the lazy getters fall back to the source
        /// again.
        /// </summary>
        public void MergeWith(IColumn item)
        {
            Alias = item.HeaderText;
            // Converts the footer aggregate to ColumnAggregate by enum name, ignoring case; a name
            // missing from ColumnAggregate makes Enum.Parse throw.
            Aggregate = (ColumnAggregate)Conversions.ToInteger(Enum.Parse(this.Aggregate.GetType(), item.FooterAggregate.ToString(), true));
            FormatString = item.CellFormatString;
            Formula = item.Formula;
            HorizontalAlign = item.HorizontalAlign;
            VerticalAlign = item.VerticalAlign;
            GrandTotalFormula = item.FooterText;
            DisplayWidth = item.Width;
            Url = item.Url;
            ApplySourceFormat = item.ApplySourceFormat;
            this._order = item.ColumnOrder;
            _visibleStr = item.Visible;
            // Header and footer flags arrive as strings; blank or unparsable text leaves the
            // current flag (default true) untouched.
            if (!(string.IsNullOrWhiteSpace(item.ShowFooter)))
            {
                Boolean resultBool;
                if (Boolean.TryParse(item.ShowFooter, out resultBool))
                {
                    this._ShowFooter = resultBool;
                }
            }
            if (!(string.IsNullOrWhiteSpace(item.ShowHeader)))
            {
                Boolean resultBool;
                if (Boolean.TryParse(item.ShowHeader, out resultBool))
                {
                    this._ShowHeader = resultBool;
                }
            }
        }

        /// <summary>
        /// Gets the table this column is related to.
        /// </summary>
        public IDBTable Table
        {
            // Resolved from the parent chain each time, so it is null until a table parent has
            // been set.
            get { return GetParent<IDBTable>(); }
        }

        private DataType? _dataType;
        /// <summary>
        /// Gets or sets the data type for this column.
        /// </summary>
        public DataType DataType
        {
            // Parsed once from the source's data type string and cached, including when the result
            // is Unknown.
            get
            {
                if (!_dataType.HasValue)
                {
                    _dataType = DataType.Unknown;

                    // Do not consider values that are undefined
                    if (!string.IsNullOrWhiteSpace(_DBColumn.DataType) &&
                        Enum.IsDefined(_dataType.Value.GetType(), _DBColumn.DataType))
                    {
                        _dataType = (DataType)(Conversions.ToInteger(Enum.Parse(_dataType.Value.GetType(), _DBColumn.DataType)));
                    }
                }
                return _dataType.Value;
            }
            protected set
            {
                _dataType = value;
            }
        }

        /// <summary>
        /// Gets a valid number formatting string, depending on the DataType of the 
        /// parameter.
        /// </summary>
        public static string GetFomatString(DataType dataType)
        {
            // Maps a data type to a default format code; Boolean, Unknown and any other type get
            // an empty string.
            switch (dataType)
            {
                case DataType.Date:
                case DataType.DateTime:
                    {
                        return "m/d/yyyy";
                    }

                case DataType.Integer:
                    {
                        return "#,##0";
                    }

                case DataType.Text:
                    {
                        return "@";
                    }

                default:
                    {
                        return string.Empty;
                    }
            }
        }

        private string _footerText;

        /// <summary>
        /// Gets or sets a formatting string for any field that uses this column.  
        /// This is specifically intended for numbers.
        /// </summary>
        public string FormatString
        {
            // Precedence is local override, then the source's format string, then the data type
            // default; for example an Integer column with neither set returns "#,##0".
            get
            {
                string returnValue = "";
                // The local override is tested with IsNullOrEmpty, so a whitespace-only override
                // is still returned, while the source value must be non-blank.
                if (!string.IsNullOrEmpty(_formatString))
                {
                    returnValue = _formatString;
                }
                else if (!string.IsNullOrWhiteSpace(_DBColumn.FormatString))
                {
                    returnValue = _DBColumn.FormatString;
                }
                else
                {
                    returnValue = GetFomatString(DataType);
                }
                return returnValue;
            }
            private set
            {
                _formatString = value;
            }
        }

        public void SetFormatString(string formatString)
        {
            FormatString = formatString;
        }

        public void SetFormatString(DataType dataType)
        {
            FormatString = GetFomatString(dataType);
        }

        public DBExpressionInfo Expression
        {
            // A local expression takes precedence; otherwise the source's expression is returned
            // on every read without being cached.
            get
            {
                DBExpressionInfo returnValue;
                if (_expression is null)
                {
                    returnValue = _DBColumn.Expression;
                }
                else
                {
                    returnValue = _expression;
                }
                return returnValue;
            }
            protected set
            {
                _expression = value;
            }
        }

        public string Alias
        {
            // Unresolved lookup that still defaults to the column name, so tokens such as
            // {ParentAlias} come back literally.
            get { return this[false]; }
            internal set { _alias = value; }
        }

        internal bool IsFromXMLModel
        {
            get { return _isFromXMLModel; }
        }

        public string OriginalAlias
        {
            get { return _originalAlias; }
        }

        /// <summary>
        /// Initialized to true; only the name-based constructors, including the list-column
        /// constructor that chains to one of them, set it to false.
        /// </summary>
        private readonly Boolean _isFromXMLModel = true;

        private const string PARENT_ALIAS_TOKEN = "{ParentAlias}";
        private const string PARENT_NAME_TOKEN = "{ParentName}";
        private const string PARENT_DISPLAY_NAME_TOKEN = "{ParentDisplayName}";

        /// <summary>
        /// Returns the alias, optionally replacing parent tokens and optionally falling back to the
        /// source name when no alias exists.
        /// </summary>
        public string this[bool resolve, bool defaultToName = true]
        {
            get
            {
                string returnValue = "";
                // Order of lookup: local alias, then a wrapped DBColumn's own indexer with the
                // same flags, then the source interface alias.
                if (!string.IsNullOrEmpty(_alias))
                {
                    returnValue = _alias;
                }
                else if (_DBColumn is DBColumn)
                {
                    // The wrapped column substitutes tokens using its own Table first; any tokens
                    // it could not replace are then handled with this column's Table below.
                    returnValue = ((DBColumn)_DBColumn)[resolve, defaultToName];
                }
                else if (!string.IsNullOrEmpty(_DBColumn.Alias))
                {
                    returnValue = _DBColumn.Alias;
                }

                // With defaultToName false a missing alias yields an empty string.
                if (defaultToName && string.IsNullOrWhiteSpace(returnValue))
                {
                    returnValue = _DBColumn.Name;
                }

                // Example: alias "{ParentAlias} Total" on a table whose alias is "Sales" resolves
                // to "Sales Total"; without a table the tokens stay as written.
                if (resolve 
                    && Table is object)
                {
                    if (returnValue.Contains(PARENT_ALIAS_TOKEN))
                    {
                        returnValue = returnValue.Replace(PARENT_ALIAS_TOKEN, Table.Alias);
                    }

                    if (returnValue.Contains(PARENT_NAME_TOKEN))
                    {
                        returnValue = returnValue.Replace(PARENT_NAME_TOKEN, Table.Name);
                    }

                    if (returnValue.Contains(PARENT_DISPLAY_NAME_TOKEN))
                    {
                        // The display-name token is replaced with the table alias, the same value
                        // as the alias token.
                        returnValue = returnValue.Replace(PARENT_DISPLAY_NAME_TOKEN, Table.Alias);
                    }
                }
                return returnValue;
            }
        }

        private Boolean _ShowHeader = true;

        private Boolean _ShowFooter = true;

        public Boolean Visible
        {
            // A blank string counts as visible; otherwise Boolean.TryParse decides, so "false"
            // hides the column and unparsable text such as "yes" also hides it.
            get
            {
                Boolean resultBool;
                if (string.IsNullOrWhiteSpace(VisibleStr))
                {
                    return true;
                }
                else if (Boolean.TryParse(VisibleStr, out resultBool))
                {
                    return resultBool;
                }
                else
                {
                    return false;
                }
            }
        }

        private string _visibleStr;

        public string VisibleStr
        {
            get { return _visibleStr; }
            internal set { _visibleStr = value; }
        }

        private ColumnAggregate _aggregate;

        /// <value>
        /// When using the DBColumn in the list control, the _aggregate is 
        /// represented only in that list control.
        /// </value>
        public ColumnAggregate Aggregate
        {
            get
            {
                // Enum value 0 is treated as "not set": the source aggregate is copied in on first
                // read, and assigning 0 later makes the next read fall back again.
                if ((int)_aggregate == 0)
                {
                    _aggregate = _DBColumn.Aggregate;
                }

                return _aggregate;
            }
            set
            {
                _aggregate = value;
            }
        }

        private string _formula;

        public string Formula
        {
            get
            {
                // Blank formulas fall back to the source formula and the copy is kept; a blank
                // source formula is fetched again on each read.
                if (string.IsNullOrWhiteSpace(_formula))
                {
                    _formula = _DBColumn.Formula;
                }

                return _formula;
            }
            set
            {
                _formula = value;
            }
        }

        private HorizontalAlign _horizontalAlign;

        public HorizontalAlign HorizontalAlign
        {
            get
            {
                // Same zero-means-unset rule as Aggregate, applied to horizontal alignment.
                if ((int)_horizontalAlign == 0)
                {
                    _horizontalAlign = _DBColumn.HorizontalAlign;
                }

                return _horizontalAlign;
            }
            set
            {
                _horizontalAlign = value;
            }
        }

        private VerticalAlign _verticalAlign;

        public VerticalAlign VerticalAlign
        {
            get
            {
                // Same zero-means-unset rule, applied to vertical alignment.
                if ((int)_verticalAlign == 0)
                {
                    _verticalAlign = _DBColumn.VerticalAlign;
                }

                return _verticalAlign;
            }
            set
            {
                _verticalAlign = value;
            }
        }

        public string GrandTotalFormula
        {
            get
            {
                // The grand total formula is stored in _footerText, which MergeWith(IColumn) fills
                // from the list column's footer text.
                if (string.IsNullOrWhiteSpace(_footerText))
                {
                    _footerText = _DBColumn.GrandTotalFormula;
                }

                return _footerText;
            }
            set
            {
                _footerText = value;
            }
        }

        /// <summary>
        /// Negative means "not set"; the first read copies the source width, and assigning a
        /// negative value makes the next read fall back again.
        /// </summary>
        private int _width = -1;

        public int DisplayWidth
        {
            get
            {
                if (_width < 0)
                {
                    _width = _DBColumn.DisplayWidth;
                }

                return _width;
            }
            set
            {
                _width = value;
            }
        }

        private DBExpressionInfo _expression;

        private string _url;

        public string Url
        {
            get { return _url; }
            set { _url = value; }
        }

        private Boolean _applySourceFormat;

        public Boolean ApplySourceFormat
        {
            get { return _applySourceFormat; }
            set { _applySourceFormat = value; }
        }

        private int _order;

        public Boolean ShowHeader
        {
            get { return _ShowHeader; }
            set { _ShowHeader = value; }
        }

        public Boolean ShowFooter
        {
            get { return _ShowFooter; }
            set { _ShowFooter = value; }
        }

        public void SetDataType(DataType dataType)
        {
            _dataType = dataType;
        }

        /// <summary>
        /// Derives the data type from query metadata: all numeric DbTypes, including Decimal and
        /// Double, map to Integer, Time maps to DateTime, and Binary, Guid, Object, Xml and
        /// unlisted types leave the current data type unchanged.
        /// </summary>
        internal void SetDataType(MetadataField metaDataField)
        {
            switch (metaDataField.FieldType)
            {
                case DbType.AnsiString:
                case DbType.AnsiStringFixedLength:
                case DbType.String:
                case DbType.StringFixedLength:
                    {
                        _dataType = DataType.Text;
                        break;
                    }

                case DbType.Byte:
                case DbType.Currency:
                case DbType.Decimal:
                case DbType.Double:
                case DbType.Int16:
                case DbType.Int32:
                case DbType.Int64:
                case DbType.SByte:
                case DbType.Single:
                case DbType.UInt16:
                case DbType.UInt32:
                case DbType.UInt64:
                case DbType.VarNumeric:
                    {
                        _dataType = DataType.Integer;
                        break;
                    }

                case DbType.Boolean:
                    {
                        _dataType = DataType.Boolean;
                        break;
                    }

                case DbType.Date:
                    {
                        _dataType = DataType.Date;
                        break;
                    }

                case DbType.DateTime:
                case DbType.DateTime2:
                case DbType.Time:
                    {
                        _dataType = DataType.DateTime;
                        break;
                    }

                case DbType.Binary:
                case DbType.Guid:
                case DbType.Object:
                case DbType.Xml:

                    break;


                default:
                    {
                        return;
                    }
            }
        }

        /// <summary>
        /// Builds a readable label from the name by splitting on spaces and underscores and
        /// title-casing each piece; for example "order_total id" becomes "Order Total Id".
        /// </summary>
        private String GetAliasFromName()
        {
            // Null or blank names are returned as they are, without splitting.
            if (string.IsNullOrWhiteSpace(this.Name))
            {
                return this.Name;
            }

            string output = string.Empty;
            char[] splitChars = new char[] { ' ', '_' };
            var splittedNames = Name.Split(splitChars);
            for (int i = 0, loopTo = checked(splittedNames.Count() - 1); i <= loopTo; i++)
            {
               string part = splittedNames[i];
                                // Empty pieces from repeated separators are skipped, but a space
                                // is added after every non-empty piece except the last array
                                // entry, so "name_" gives "Name " with a trailing space.
                                if (!string.IsNullOrWhiteSpace(part))
                {
                    output += part[0].ToString().ToUpper() + part.Substring(1).ToLower();
                    if (i < checked(splittedNames.Count() - 1))
                    {
                        output += " ";
                    }
                }
            }
            return output;

        }

        public System.Xml.XmlElement GetXMLElement(System.Xml.XmlDocument doc)
        {
            var returnValue = doc.CreateElement("DataColumn");
            returnValue.SetAttribute("Name", Name);
            // When no distinct alias exists, the attribute holds the title-cased label derived
            // from the name rather than the raw name.
            returnValue.SetAttribute("Alias", (Alias == Name || string.IsNullOrWhiteSpace(Alias)) ? this.GetAliasFromName() : Alias);
            return returnValue;
        }

        bool IDBColumn.ApplySourceFormat
        {
            get { return ApplySourceFormat; }
        }

        string IDBColumn.Alias
        {
            get { return this[false]; }
        }

        public string AlternativeName
        {
            get
            {
                if (string.IsNullOrEmpty(_DBColumn.AlternativeName))
                {
                    return _DBColumn.Name;
                }
                else
                {
                    return _DBColumn.AlternativeName;
                }
            }
        }

        /// <summary>
        /// Returns the source's raw data type string, not the parsed DataType of this instance.
        /// </summary>
        string IDBColumn.DataType
        {
            get { return _DBColumn.DataType; }
        }

        public string Description
        {
            get { return _DBColumn.Description; }
        }

        int IDBColumn.DisplayWidth
        {
            get { return DisplayWidth; }
        }

        DBExpressionInfo IDBColumn.Expression
        {
            get { return Expression; }
        }

        string IDBColumn.FormatString
        {
            get { return FormatString; }
        }

        /// <summary>
        /// Exposes the unparsed visibility string, so interface consumers see blank or unparsable
        /// text as it was stored.
        /// </summary>
        string IDBColumn.Visible
        {
            get { return VisibleStr; }
        }

        ColumnAggregate IDBColumn.Aggregate
        {
            get { return Aggregate; }
        }

        string IDBColumn.Formula
        {
            get { return Formula; }
        }

        string IDBColumn.GrandTotalFormula
        {
            get { return GrandTotalFormula; }
        }

        HorizontalAlign IDBColumn.HorizontalAlign
        {
            get { return HorizontalAlign; }
        }

        VerticalAlign IDBColumn.VerticalAlign
        {
            get { return VerticalAlign; }
        }

        string IDBColumn.Url
        {
            get { return Url; }
        }

        public int ColumnOrder
        {
            get { return _DBColumn.ColumnOrder; }
        }

        /// <summary>
        /// The clone wraps this instance as its source, so its alias and other unset values resolve
        /// through this column; it keeps the XML-model flag's default of true and therefore reports
        /// Order from ColumnOrder.
        /// </summary>
        internal DBColumn Clone()
        {
            return new DBColumn(this, Table);
        }

        protected override object CloneAsObj()
        {
            return Clone();
        }

        internal override int Order
        {
            // XML-model instances report the source's column order; others report the order copied
            // from a list column by MergeWith(IColumn).
            get
            {
                if (_isFromXMLModel)
                {
                    // DBColumns from XML auto-generated Models can't have column order, 
                    // return the DBColumn order
                    return ColumnOrder;
                }
                else
                {
                    // DBColumns from application/user can have column order
                    return _order;
                }
            }
        }
    }
}
