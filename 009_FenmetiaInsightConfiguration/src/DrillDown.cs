/*
 * Holds one drill-down definition copied from an IDrilldown, lets later definitions be layered
 * onto it with MergeWith, and exposes its table, columns and sheet settings. Column data flows
 * from the stored ColumnInfo array into a Table, or into a named table from ConfigurationManager,
 * and from that table into a cached list of Column wrappers. GetCompareDrilldown and
 * AddCompareColumns work as a pair. GetCompareDrilldown builds a merged copy whose value columns
 * carry 1 and 2 suffixes. AddCompareColumns finds such a pair and appends variance and percentage
 * columns with formulas over their positions.
 */
namespace Fenmetia.Insight.Configuration {
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Windows.Forms;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;

    public class DrillDown : XDIFObjectBase, IDrilldown {

        /// <summary>
        /// Name of an entry in ConfigurationManager.Instance.TableInfos; when it is set, Table uses
        /// that entry instead of the local column settings.
        /// </summary>
        private string _tableName;
        private string _caption;
        private string _sheetName;
        private string _AutoGenerateColumns;
        private ColumnInfo[] _columnInfos;
        private bool _showEmptyText;
        private IDrilldown _drillDownBase;
        private bool _beginGroup;
        private int _faceId;
        /// <summary>
        /// Cache for the Columns property; it is built on the first read and MergeWith does not
        /// rebuild it, so merges made after that read do not reach it.
        /// </summary>
        private List<Column> _columns;

        /// <summary>
        /// Takes every value from the given drilldown and keeps that drilldown as the base passed
        /// to Table; columns are stored in the order produced by Order() and stay null when the
        /// source has none.
        /// </summary>
        public DrillDown(IDrilldown drilldown) : base(drilldown) {
            _faceId = -1;
            this.SetParent(drilldown.Parent);
            _tableName = drilldown.TableName;
            _caption = drilldown.Caption;
            _sheetName = drilldown.SheetName;
            _AutoGenerateColumns = drilldown.AutoGenerateColumns;
            if ((drilldown.Columns != null)) {
                _columnInfos = drilldown.Columns.Order();
            }
            _showEmptyText = drilldown.ShowEmptyText;
            _drillDownBase = drilldown;
            _beginGroup = drilldown.BeginGroup;
            _faceId = drilldown.FaceId;
        }

        /// <summary>
        /// Sends drill-down items to the typed overload so their drill-down fields are merged too;
        /// any other node gets only the base merge.
        /// </summary>
        internal override void MergeWith(INamedConfigurationNode item) {
            if ((item is IDrilldown)) {
                this.MergeWith(((IDrilldown)(item)));
            }
            else {
                base.MergeWith(item);
            }
        }

        /// <summary>
        /// Overlays item on this definition: the base merge runs first, then each text field is
        /// taken only when item's value is not blank, so blank values in item never erase existing
        /// ones. SheetName is also skipped when it equals DefaultName, which the SheetName getter
        /// reports for an unset sheet. ShowEmptyText is always taken from item.
        /// </summary>
        public void MergeWith(IDrilldown item) {
            base.MergeWith(item);
            if (!String.IsNullOrWhiteSpace(item.TableName)) {
                _tableName = item.TableName;
            }
            if (((!String.IsNullOrEmpty(item.Caption)) && StringType.StrCmp(item.Caption.Trim(), "", false) != 0)) {
                _caption = item.Caption;
            }
            if ((String.IsNullOrWhiteSpace(item.SheetName) == false) && (Operators.CompareString(item.SheetName, DrillDown.DefaultName, false) != 0)) {
                _sheetName = item.SheetName;
            }
            if (((!String.IsNullOrEmpty(item.AutoGenerateColumns)) && StringType.StrCmp(item.AutoGenerateColumns.Trim(), "", false) != 0)) {
                _AutoGenerateColumns = item.AutoGenerateColumns;
            }
            // Columns from item replace a null array outright; otherwise the two arrays are
            // combined by MergeWith.
            if ((item.Columns != null)) {
                if ((this._columnInfos == null)) {
                    _columnInfos = item.Columns;
                }
                else {
                    this._columnInfos = this._columnInfos.MergeWith(item.Columns).ToArray();
                }
            }
            _showEmptyText = item.ShowEmptyText;
            // An XDIFObjectBase or DrilldownInfo base is replaced by a merged copy, and with no
            // base the item itself becomes the base.
            if (((this._drillDownBase != null) && (this._drillDownBase is XDIFObjectBase))) {
                XDIFObjectBase baseCopy = ((XDIFObjectBase)this._drillDownBase).Clone();
                baseCopy.MergeWith((IXDIFObjectBase)item);
                this._drillDownBase = (IDrilldown)baseCopy;
            }
            else if (((this._drillDownBase != null) && (this._drillDownBase is DrilldownInfo))) {
                DrilldownInfo drillDownInfo = ((DrilldownInfo)this._drillDownBase);
                this._drillDownBase = drillDownInfo.GetMergedObject(item);
            }
            else {
                this._drillDownBase = item;
            }
        }

        /// <summary>
        /// Resolves the table on each read: a non-empty _tableName is looked up in the shared
        /// TableInfos, while null or empty (VB string comparison treats null as empty) builds a new
        /// Table from the base drilldown and the local column settings each time.
        /// </summary>
        public ITable Table {
            get {
                ITable _table;
                if ((StringType.StrCmp(this._tableName, "", false) != 0)) {
                    _table = ConfigurationManager.Instance.TableInfos[this._tableName];
                }
                else {
                    _table = new Table(this._drillDownBase, this._AutoGenerateColumns, this._columnInfos, this._showEmptyText);
                }
                return _table;
            }
        }

        /// <summary>
        /// Wraps each ColumnInfo from the table in a Column, once; the cached list is returned
        /// directly, so AddCompareColumns and GetCompareDrilldown change it in place and later
        /// reads see those changes.
        /// </summary>
        public IList<Column> Columns {
            get {
                if ((this._columns == null)) {
                    this._columns = new List<Column>();
                    Int32 _index;
                    ColumnInfo _columnInfo;
                    if ((((IListTableBase)this).Columns != null)) {
                        _index = 0;
                        ColumnInfo[] _Columns = ((IListTableBase)this).Columns;
                        while ((_index < _Columns.Length)) {
                            _columnInfo = _Columns[_index];
                            this._columns.Add(new Column(_columnInfo));
                            _index = (_index + 1);
                        }
                    }
                }
                return _columns;
            }
        }

        /// <summary>
        /// Reads through Table, so a named table's setting wins over the value stored by the
        /// constructor or MergeWith.
        /// </summary>
        public new String AutoGenerateColumns {
            get {
                return this.Table.AutoGenerateColumns;
            }
        }

        ColumnInfo[] IListTableBase.Columns {
            get {
                return this.Table.Columns;
            }
        }

        /// <summary>
        /// Reads through Table, so a named table's setting wins over the stored field.
        /// </summary>
        public new Boolean ShowEmptyText {
            get {
                return this.Table.ShowEmptyText;
            }
        }

        public new String Caption {
            get {
                return this._caption;
            }
        }

        /// <summary>
        /// Null or empty sheet names are reported as DefaultName.
        /// </summary>
        public new String SheetName {
            get {
                String _text;
                if (String.IsNullOrEmpty(this._sheetName)) {
                    _text = DrillDown.DefaultName;
                }
                else {
                    _text = this._sheetName;
                }
                return _text;
            }
        }

        public String TableName {
            get {
                return this._tableName;
            }
        }

        public Boolean BeginGroup {
            get {
                return this._beginGroup;
            }
        }

        public int FaceId {
            get {
                return this._faceId;
            }
        }

        public override XDIFObjectBase Clone() {
            DrillDown drilldown = new DrillDown(this);
            return drilldown;
        }

        /// <summary>
        /// Finds the first named column that has a later value-compare column whose name, minus its
        /// last character, equals the same-length start of the earlier name; only that first pair
        /// is used.
        /// </summary>
        public void AddCompareColumns() {
            Column _compareCol = null;
            Column _col = null;
            Int32 _compStart = 0;
            Int32 _compEnd = 0;
            Int32 _lastIndex = Columns.Count - 1;
            Int32 _columnIndex = 0;
            while (_columnIndex <= _lastIndex) {
                _col = this.Columns[_columnIndex];
                if ((String.IsNullOrEmpty(_col.Name) == false)) {
                    List<Column> _remainingCols = this.Columns.Skip(_columnIndex + 1).ToList();
                    // A one-character compare name leaves an empty prefix, which matches any named
                    // column at least that long.
                    _compareCol = _remainingCols.FirstOrDefault(c => (c.CompareType == CompareType.Value) && (String.IsNullOrEmpty(c.Name) == false) && (_col.Name.Length >= c.Name.Length) && (Operators.CompareString(c.Name.Substring(0, c.Name.Length - 1), _col.Name.Substring(0, c.Name.Length - 1), false) == 0));
                    if (_compareCol != null) {
                        // Both numbers are 1-based positions. With Sales1 at index 2 and Sales2 at
                        // index 5, Skip(3) puts Sales2 at index 2 of _remainingCols, so _compStart
                        // = 3 and _compEnd = 2 + 2 + 2 = 6.
                        _compStart = _columnIndex + 1;
                        _compEnd = _columnIndex + _remainingCols.IndexOf(_compareCol) + 2;
                        break;
                    }
                }
                _columnIndex = _columnIndex + 1;
            }

            // Nothing is added when no pair was found; otherwise the variance and percentage
            // columns are appended after all existing columns.
            if ((_compareCol != null)) {
                ColumnInfo _varCol = new ColumnInfo() {
                  Name = VarianceColumnName,
                  FooterAggregate = _col.FooterAggregate,
                  HorizontalAlign = HorizontalAlign.Right
                };
                // For the example above this gives ={$6}-{$3}: the later column minus the earlier
                // one, with positions written as {$n} placeholders.
                _varCol.Formula = String.Format("={1}-{0}", "{$" + _compStart.ToString() + "}", "{$" + _compEnd.ToString() + "}");
                // Takes the width of the wider compared column, but never less than 12.
                _varCol.Width = new Int32[] {
                  _col.Width,
                  _compareCol.Width,
                  12
                }.Max();
                _varCol.ApplySourceFormat = _col.ApplySourceFormat | _compareCol.ApplySourceFormat;
                this.Columns.Add(new Column(_varCol));
                ColumnInfo _ratioCol = new ColumnInfo() {
                  Name = VariancePercentColumnName,
                  HeaderText = "%",
                  CellFormatString = "0.00%",
                  HorizontalAlign = HorizontalAlign.Right,
                  Width = 12
                };
                // For the example this gives =IF({$3}=0,"-",({$6}/{$3})-1): a dash when the
                // earlier value is zero, otherwise the relative change. The footer reuses the same
                // formula.
                _ratioCol.Formula = String.Format("=IF({0}=0,\"-\",({1}/{0})-1)", "{$" + _compStart.ToString() + "}", "{$" + _compEnd.ToString() + "}");
                _ratioCol.FooterText = _ratioCol.Formula;
                this.Columns.Add(new Column(_ratioCol));
            }
        }

        /// <summary>
        /// Reports DefaultName in place of DefaultDescription, which lets GetCompareDrilldown skip
        /// an unset drill2 description by comparing it with DefaultName.
        /// </summary>
        public override String Description {
            get {
                String _desc = base.Description;
                if (_desc.Equals(DefaultDescription)) {
                    _desc = DefaultName;
                }
                return _desc;
            }
            protected set {
                base.Description = value;
            }
        }

        /// <summary>
        /// Builds a comparison drill-down from a copy of drill1 with drill2's non-blank settings
        /// laid over it. drill2's value-compare columns are added beside drill1's as suffixed
        /// pairs, and every column with CompareType.None is then removed. Both arguments must be
        /// non-null.
        /// </summary>
        public static DrillDown GetCompareDrilldown(DrillDown drill1, DrillDown drill2) {
            if ((drill1 == null)) {
                throw new ArgumentNullException("drill1");
            }
            if ((drill2 == null)) {
                throw new ArgumentNullException("drill2");
            }
            DrillDown _mergedDrill = (DrillDown)(drill1.Clone().Clone());
            if ((String.IsNullOrWhiteSpace(drill2.CategoryName) == false)) {
                _mergedDrill.CategoryName = drill2.CategoryName;
            }
            if ((String.IsNullOrWhiteSpace(drill2.ConnectionNo) == false)) {
                _mergedDrill.ConnectionNo = drill2.ConnectionNo;
            }
            if ((String.IsNullOrWhiteSpace(drill2.Description) == false) && (Operators.CompareString(drill2.Description, DrillDown.DefaultName, false) != 0)) {
                _mergedDrill.Description = drill2.Description;
            }
            if ((String.IsNullOrWhiteSpace(drill2.DisplayName) == false)) {
                _mergedDrill.DisplayName = drill2.DisplayName;
            }
            if ((drill2.Examples != null)) {
                _mergedDrill.Examples = drill2.Examples;
            }
            // Options are combined when either side has any.
            if ((_mergedDrill.Options != null) || (drill2.Options != null)) {
                _mergedDrill.Options = new NamedConfigurationNodeCollection<NameValueConfigurationNode>(_mergedDrill.Options.MergeWith(drill2.Options));
            }
            if ((drill2.PrefetchQueryInfo != null)) {
                _mergedDrill.PrefetchQueryInfo = drill2.PrefetchQueryInfo;
            }
            if ((drill2.QueryInfo != null)) {
                _mergedDrill.QueryInfo = drill2.QueryInfo;
            }
            if ((drill2.Remarks != null)) {
                _mergedDrill.Remarks = drill2.Remarks;
            }
            if (drill2.ResultQueryInfo != null) {
                _mergedDrill.ResultQueryInfo = drill2.ResultQueryInfo;
            }
            if (!string.IsNullOrWhiteSpace(drill2.ShortDescription)) {
                _mergedDrill.ShortDescription = drill2.ShortDescription;
            }
            // add report specific parameters to base parameter configuration
            if ((_mergedDrill.Parameters != null) && (drill2.Parameters != null)) {
                _mergedDrill.Parameters.AddOrReplaceItems(drill2.Parameters);
            }
            if ((drill1.Columns != null) && (drill2.Columns != null)) {
                foreach (Column _col2 in drill2.Columns) {
                    Column _existingCol = _col2;
                    // A value column in drill2 whose name matches a column in the copy
                    // (case-sensitive) turns the pair into two columns. The copy's column is
                    // renamed with suffix 1 and moved to the end, and drill2's clone gets suffix
                    // 2, so Sales becomes Sales1 and Sales2, the form AddCompareColumns looks for.
                    // An unmatched drill2 value column still gets suffix 2.
                    if (_col2.CompareType == CompareType.Value) {
                        // comparer value columns should replace
                        Column _mergedCol = _mergedDrill.Columns.FirstOrDefault(c => (Operators.CompareString(c.Name, _existingCol.Name, false) == 0));
                        Column _newCol = _col2.Clone();
                        if (_mergedCol != null) {
                            Column _cloned = _mergedCol.Clone();
                            _cloned.Name = _cloned.Name + "1";
                            _mergedDrill.Columns.Remove(_mergedCol);
                            _mergedDrill.Columns.Add(_cloned);
                        }
                        _newCol.Name = _newCol.Name + "2";
                        _mergedDrill.Columns.Add(_newCol);
                    }
                    else {
                        // Other drill2 columns are added only when no drill1 column has equal
                        // properties, so shared columns are not duplicated.
                        if (!drill1.Columns.Any(c => c.ArePropertiesEqual(_existingCol))) {
                            _mergedDrill.Columns.Add(_col2);
                        }
                    }
                }
            }
            // remove unnecesary compare columns
            for (int iColIndex = _mergedDrill.Columns.Count - 1; iColIndex >= 0; iColIndex += -1) {
                Column _cTest = _mergedDrill.Columns[iColIndex];
                switch (_cTest.CompareType) {
                    case CompareType.None:
                        _mergedDrill.Columns.RemoveAt(iColIndex);
                        break;
                    default:
                        break;
                }
            }
            return _mergedDrill;
        }
    }

}
