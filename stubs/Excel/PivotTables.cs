// Stands in for Excel's pivot tables fed by an external data source: a workbook's pivot caches
// (each holding the records of the ADO recordset handed to it, and the workbook connection Excel
// makes for it), the pivot tables made from them, and their fields (row fields in tabular,
// outline or compact form, data fields with their aggregate, subtotals, collapsed items, sort
// order, repeated labels, number formats). A pivot table is laid out into the sheet's cells as
// Excel shows it (a header row, the item rows, the field subtotals and a grand total) each time
// it is refreshed or changed while ManualUpdate is off; then SheetPivotTableUpdate is raised.
// ClosedXML keeps the cells; it cannot compute a pivot table's values from an external source,
// so the layout is done here. Column and page fields and calculated fields are not kept.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    public partial class Workbook
    {
        internal readonly List<PivotCache> PivotCacheList = new List<PivotCache>();
        public PivotCaches PivotCaches() => new PivotCaches(this);
    }

    public partial class Worksheet
    {
        internal readonly List<PivotTable> PivotTableList = new List<PivotTable>();
    }

    public class PivotCaches : MarshalByRefObject, IEnumerable
    {
        private readonly Workbook _book;
        internal PivotCaches(Workbook book) { _book = book; }
        public ApplicationClass Application => _book.Application;
        public object Parent => _book;
        public int Count => _book.PivotCacheList.Count;

        public PivotCache this[object Index]
        {
            get
            {
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > Count) throw Errors.SubscriptOutOfRange();
                return _book.PivotCacheList[i - 1];
            }
        }

        /// <summary>A cache for an external source (xlExternal = 2), filled by setting its Recordset.</summary>
        public PivotCache Create(object SourceType, object SourceData = null, object Version = null)
        {
            if (Convert.ToInt32(SourceType) != 2) throw Errors.Com("Only external pivot caches (xlExternal) are kept by this Excel.");
            return new PivotCache(_book);
        }

        public PivotCache Add(object SourceType, object SourceData = null) => Create(SourceType, SourceData);

        public IEnumerator GetEnumerator() => _book.PivotCacheList.ToList().GetEnumerator();
    }

    public class PivotCache : MarshalByRefObject
    {
        private readonly Workbook _book;
        private object _recordset;
        internal readonly List<string> FieldNames = new List<string>();
        internal readonly List<Type> FieldTypes = new List<Type>();
        internal readonly List<object[]> Records = new List<object[]>();
        internal readonly List<PivotTable> Tables = new List<PivotTable>();

        internal PivotCache(Workbook book)
        {
            _book = book;
            WorkbookConnection = new WorkbookConnection(this);
        }

        public ApplicationClass Application => _book.Application;
        public object Parent => _book;
        internal Workbook Book => _book;
        public WorkbookConnection WorkbookConnection { get; private set; }
        /// <summary>
        /// This string is only stored, because records come from Recordset alone, whereas in Excel
        /// the connection string names the source that a refresh queries.
        /// </summary>
        public string Connection { get; set; } = "OLEDB;";

        /// <summary>Its place among the workbook's caches; a cache joins them with its first pivot table.</summary>
        public int Index => _book.PivotCacheList.IndexOf(this) + 1;

        /// <summary>Setting a recordset reads its fields and records (from the first row to EOF).</summary>
        public ADODB.Recordset Recordset
        {
            get => (ADODB.Recordset)_recordset;
            set
            {
                _recordset = value;
                Read();
            }
        }

        public void Refresh()
        {
            Read();
            // A pivot table went with its sheet when the sheet was deleted.
            foreach (var table in Tables.Where(t => !_book.SheetList.Contains(t.Parent)).ToList()) table.Removed();
            foreach (var table in Tables.ToList()) table.Update();
        }

        private void Read()
        {
            var rs = (ADODB.Recordset)_recordset;
            FieldNames.Clear();
            FieldTypes.Clear();
            Records.Clear();
            if (rs == null) return;
            foreach (ADODB.Field f in rs.Fields)
            {
                FieldNames.Add(f.Name);
                FieldTypes.Add(ClrType(f.Type));
            }
            if (rs.RecordCount == 0) return;
            rs.MoveFirst();
            while (!rs.EOF)
            {
                var row = new object[FieldNames.Count];
                for (int i = 0; i < row.Length; i++)
                {
                    var v = rs.Fields[i].Value;
                    row[i] = v == null || v is DBNull ? null : v;
                }
                Records.Add(row);
                rs.MoveNext();
            }
        }

        private static Type ClrType(ADODB.DataTypeEnum type)
        {
            switch (type)
            {
                case ADODB.DataTypeEnum.adBoolean: return typeof(bool);
                case ADODB.DataTypeEnum.adDate: return typeof(DateTime);
                case ADODB.DataTypeEnum.adChar:
                case ADODB.DataTypeEnum.adVarWChar: return typeof(string);
                default: return typeof(double);
            }
        }

        public PivotTable CreatePivotTable(object TableDestination, object TableName = null, object ReadData = null, object DefaultVersion = null)
        {
            Range destination = TableDestination as Range
                ?? (TableDestination is string address ? _book.Application.Range(address) : null)
                ?? throw Errors.Com("The PivotTable report destination is not valid.");
            var sheet = destination.Sheet;
            sheet.CheckWritable();
            string name = TableName as string;
            if (string.IsNullOrEmpty(name))
            {
                int n = 1;
                while (_book.SheetList.SelectMany(s => s.PivotTableList).Any(t => t.Name == "PivotTable" + n)) n++;
                name = "PivotTable" + n;
            }
            else if (sheet.PivotTableList.Any(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)))
            {
                throw Errors.Com("A PivotTable report with that name already exists on the destination sheet.");
            }
            if (!_book.PivotCacheList.Contains(this)) _book.PivotCacheList.Add(this);
            var table = new PivotTable(this, sheet, destination.Row, destination.Column, name);
            Tables.Add(table);
            sheet.PivotTableList.Add(table);
            table.Update();
            return table;
        }

        internal void Forget(PivotTable table)
        {
            Tables.Remove(table);
            if (Tables.Count == 0) _book.PivotCacheList.Remove(this);
        }

        internal void DeleteConnection() => WorkbookConnection = null;
    }

    /// <summary>The workbook connection Excel makes for an external pivot cache.</summary>
    public class WorkbookConnection : MarshalByRefObject
    {
        private readonly PivotCache _cache;
        internal WorkbookConnection(PivotCache cache) { _cache = cache; Name = "Connection"; }
        public ApplicationClass Application => _cache.Application;
        public object Parent => _cache.Book;
        public string Name { get; set; }
        internal PivotCache Cache => _cache;

        /// <summary>The pivot tables keep the records they have; the cache can no longer be refreshed from a source.</summary>
        public void Delete() => _cache.DeleteConnection();

        public void Refresh() => _cache.Refresh();
    }

    public class PivotTables : MarshalByRefObject, IEnumerable
    {
        private readonly Worksheet _sheet;
        internal PivotTables(Worksheet sheet) { _sheet = sheet; }
        public ApplicationClass Application => _sheet.Application;
        public object Parent => _sheet;
        public int Count => _sheet.PivotTableList.Count;

        public PivotTable this[object Index]
        {
            get
            {
                return Errors.Item(_sheet.PivotTableList, Index, (t, s) => string.Equals(t.Name, s, StringComparison.OrdinalIgnoreCase));
            }
        }

        public IEnumerator GetEnumerator() => _sheet.PivotTableList.ToList().GetEnumerator();
    }

    public class PivotTable : MarshalByRefObject
    {
        private readonly Worksheet _sheet;
        private readonly int _row, _column;
        private PivotCache _cache;
        private bool _manualUpdate;
        private Area? _drawn;
        internal readonly List<PivotField> Fields = new List<PivotField>();
        internal readonly List<PivotField> RowList = new List<PivotField>();
        internal readonly List<PivotField> DataList = new List<PivotField>();

        internal PivotTable(PivotCache cache, Worksheet sheet, int row, int column, string name)
        {
            _cache = cache;
            _sheet = sheet;
            _row = row;
            _column = column;
            Name = name;
            SyncFields();
        }

        public ApplicationClass Application => _sheet.Application;
        public Worksheet Parent => _sheet;
        public string Name { get; set; }
        public string Tag { get; set; } = "";
        /// <summary>
        /// This is stored only, and Draw never changes column widths, whereas Excel autofits the
        /// table's columns on update while this is true.
        /// </summary>
        public bool HasAutoFormat { get; set; } = true;
        public bool EnableFieldList { get; set; } = true;
        public bool ShowDrillIndicators { get; set; } = true;
        public bool ShowTableStyleRowHeaders { get; set; } = true;
        public bool SaveData { get; set; } = true;
        public bool RowGrand { get; set; } = true;
        internal bool RepeatLabels;

        /// <summary>While on, changes are kept and the table is laid out again when it goes off.</summary>
        public bool ManualUpdate
        {
            get => _manualUpdate;
            set { _manualUpdate = value; if (!value) Update(); }
        }

        public PivotCache PivotCache() => _cache;

        public int CacheIndex
        {
            get => _cache.Index;
            set => ChangePivotCache(_cache.Book.PivotCaches()[value]);
        }

        public void ChangePivotCache(object PivotCache)
        {
            var cache = PivotCache as PivotCache ?? throw Errors.Com("Unable to set the PivotCache.");
            if (cache == _cache) return;
            _cache.Forget(this);
            _cache = cache;
            cache.Tables.Add(this);
            if (!cache.Book.PivotCacheList.Contains(cache)) cache.Book.PivotCacheList.Add(cache);
            SyncFields();
            Update();
        }

        public object PivotFields(object Index = null)
        {
            var fields = new PivotFields(this, Fields);
            return Index == null ? (object)fields : fields[Index];
        }

        public PivotFields RowFields => new PivotFields(this, RowList);
        public PivotFields DataFields => new PivotFields(this, DataList);
        public PivotFields ColumnFields => new PivotFields(this, new List<PivotField>());
        public PivotFields HiddenFields => new PivotFields(this, Fields.Where(f => f.Orientation == 0).ToList());
        public PivotFields VisibleFields => new PivotFields(this, RowList.Concat(DataList).ToList());
        public CalculatedFields CalculatedFields() => new CalculatedFields(this);
        /// <summary>
        /// This is always null, whereas Excel returns the table's Slicers collection, which is
        /// empty when there are none.
        /// </summary>
        public object Slicers => null;

        public Range TableRange1 => new Range(_sheet, new[] { _drawn ?? Placeholder });
        public Range TableRange2 => TableRange1;

        /// <summary>xlDoNotRepeatLabels = 1, xlRepeatLabels = 2.</summary>
        public void RepeatAllLabels(object Repeat)
        {
            RepeatLabels = Convert.ToInt32(Repeat) == 2;
            Update();
        }

        /// <summary>xlCompactRow = 0, xlTabularRow = 1, xlOutlineRow = 2: the form of every row field.</summary>
        public void RowAxisLayout(object RowLayout)
        {
            int layout = Convert.ToInt32(RowLayout);
            foreach (var f in Fields)
            {
                f.Compact = layout == 0;
                f.Form = layout == 1 ? 0 : 1;
            }
            Update();
        }

        /// <summary>Adds a data field over the field's records (xlSum and the others; xlUnknown: Sum of numbers, else Count).</summary>
        public PivotField AddDataField(object Field, object Caption = null, object Function = null)
        {
            var source = Field as PivotField;
            if (source == null || source.Table != this || source.IsDataField) throw Errors.Com("Unable to get the AddDataField property of the PivotTable class.");
            int function = Function == null || Function is System.Reflection.Missing ? 1000 : Convert.ToInt32(Function);
            // Functions outside the five kept, such as xlProduct or xlStDev, which Excel accepts,
            // quietly become Sum for a numeric field and Count for any other, as does a missing
            // Function.
            if (!PivotField.Functions.ContainsKey(function)) function = source.IsNumeric ? -4157 : -4112;
            var data = new PivotField(this, source.SourceName, source.Index) { DataSource = source, FunctionValue = function };
            data.NameValue = Caption as string;
            DataList.Add(data);
            Update();
            return data;
        }

        private Area Placeholder => new Area(_row, _column, _row + 17, _column + 2);

        /// <summary>Fields follow the cache's fields; those no longer in it leave their areas.</summary>
        private void SyncFields()
        {
            var names = _cache.FieldNames;
            foreach (var f in Fields.Where(f => !names.Contains(f.SourceName)).ToList())
            {
                Fields.Remove(f);
                RowList.Remove(f);
                DataList.RemoveAll(d => d.DataSource == f);
            }
            for (int i = 0; i < names.Count; i++)
            {
                var f = Fields.FirstOrDefault(x => x.SourceName == names[i]);
                if (f == null) Fields.Insert(Math.Min(i, Fields.Count), new PivotField(this, names[i], i));
                else f.Index = i;
            }
        }

        internal void Update()
        {
            SyncFields();
            if (_manualUpdate) return;
            Draw();
            Application.RaiseEvent("SheetPivotTableUpdate", _sheet, this);
        }

        internal void Removed()
        {
            _sheet.PivotTableList.Remove(this);
            _cache.Forget(this);
        }

        // ---- layout ----

        private void Draw()
        {
            var xl = _sheet.Sheet;
            if (_drawn is Area old) xl.Range(old.R1, old.C1, old.R2, old.C2).Clear(XLClearOptions.Contents | XLClearOptions.NormalFormats);
            if (RowList.Count == 0 && DataList.Count == 0) { _drawn = null; return; }

            bool compact = RowList.Count > 0 && RowList.All(f => f.Compact);
            int labelColumns = compact ? 1 : RowList.Count;
            var lines = new List<Line>();
            if (RowList.Count == 0) lines.Add(new Line(new object[0], Totals(_cache.Records)));
            else
            {
                Emit(0, _cache.Records, new object[RowList.Count], lines);
                if (RowGrand && DataList.Count > 0) lines.Add(new Line(new object[] { "Grand Total" }, Totals(_cache.Records)) { Total = true });
            }

            int width = labelColumns + DataList.Count;
            for (int c = 0; c < width; c++)
                xl.Cell(_row, _column + c).Value = c < labelColumns ? (compact ? "Row Labels" : RowList[c].Name) : DataList[c - labelColumns].Name;
            Line previous = null;
            for (int r = 0; r < lines.Count; r++)
            {
                var line = lines[r];
                int n = line.Labels.Length;
                for (int i = 0; i < n; i++)
                {
                    // In tabular and outline form an outer label shows on the first row of its group only, unless labels repeat.
                    bool show = compact ? i == n - 1 : line.Total || RepeatLabels || i == n - 1 || previous == null
                        || previous.Labels.Length <= i || !Enumerable.Range(0, i + 1).All(k => Equals(previous.Labels[k], line.Labels[k]));
                    if (show) xl.Cell(_row + 1 + r, _column + (compact ? 0 : i)).Value = ToCell(line.Labels[i]);
                }
                for (int d = 0; d < DataList.Count && line.Values != null; d++)
                {
                    var cell = xl.Cell(_row + 1 + r, _column + labelColumns + d);
                    cell.Value = ToCell(line.Values[d]);
                    if (!string.IsNullOrEmpty(DataList[d].NumberFormat)) cell.Style.NumberFormat.Format = DataList[d].NumberFormat;
                }
                previous = line;
            }
            _drawn = new Area(_row, _column, _row + lines.Count, _column + width - 1);
        }

        private sealed class Line
        {
            internal readonly object[] Labels, Values;
            internal bool Total;
            internal Line(object[] labels, object[] values) { Labels = labels; Values = values; }
        }

        /// <summary>
        /// The rows of the items of a row field and those within them: a collapsed item (or one of
        /// the last field) is one row of totals; tabular form puts the items within first and the
        /// item's subtotal after them, outline and compact form the item's row (with its subtotal) first.
        /// </summary>
        private void Emit(int level, List<object[]> records, object[] prefix, List<Line> lines)
        {
            var field = RowList[level];
            bool last = level == RowList.Count - 1;
            foreach (var item in field.Items(records))
            {
                var group = records.Where(r => Equals(r[field.Index], item)).ToList();
                var labels = prefix.Take(level + 1).ToArray();
                labels[level] = item ?? "(blank)";
                if (last || !field.ShowDetail)
                {
                    lines.Add(new Line(labels, Totals(group)));
                }
                else if (field.Form == 1 || field.Compact)
                {
                    lines.Add(new Line(labels, field.Subtotal ? Totals(group) : null));
                    Emit(level + 1, group, labels.Concat(new object[RowList.Count]).ToArray(), lines);
                }
                else
                {
                    Emit(level + 1, group, labels.Concat(new object[RowList.Count]).ToArray(), lines);
                    if (field.Subtotal)
                    {
                        var total = (object[])labels.Clone();
                        // The label is always the item followed by " Total", because SubtotalName
                        // is never read, whereas Excel uses a field's SubtotalName as the text of
                        // its subtotal label.
                        total[level] = Convert.ToString(labels[level], CultureInfo.CurrentCulture) + " Total";
                        lines.Add(new Line(total, Totals(group)));
                    }
                }
            }
        }

        private object[] Totals(List<object[]> group) => DataList.Select(d => d.Aggregate(group)).ToArray();

        private static XLCellValue ToCell(object v)
        {
            switch (v)
            {
                case null: return Blank.Value;
                case string s: return s;
                case bool b: return b;
                case DateTime d: return d;
                default:
                    return v is IConvertible ? (XLCellValue)Convert.ToDouble(v, CultureInfo.InvariantCulture) : Convert.ToString(v, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Clearing cells that hold a whole pivot table removes it, as in Excel.</summary>
        internal static void RemoveCleared(Worksheet sheet, IEnumerable<Area> areas)
        {
            foreach (var table in sheet.PivotTableList.ToList())
            {
                var a = table._drawn ?? table.Placeholder;
                if (areas.Any(b => b.R1 <= a.R1 && b.C1 <= a.C1 && b.R2 >= a.R2 && b.C2 >= a.C2)) table.Removed();
            }
        }
    }

    public class PivotFields : MarshalByRefObject, IEnumerable
    {
        private readonly PivotTable _table;
        private readonly List<PivotField> _fields;
        internal PivotFields(PivotTable table, List<PivotField> fields) { _table = table; _fields = fields.ToList(); }
        public ApplicationClass Application => _table.Application;
        public object Parent => _table;
        public int Count => _fields.Count;

        public PivotField this[object Index]
        {
            get
            {
                var field = Index is string s
                    ? _fields.FirstOrDefault(f => string.Equals(f.Name, s, StringComparison.OrdinalIgnoreCase))
                      ?? _fields.FirstOrDefault(f => string.Equals(f.SourceName, s, StringComparison.OrdinalIgnoreCase))
                    : Convert.ToInt32(Index) >= 1 && Convert.ToInt32(Index) <= _fields.Count ? _fields[Convert.ToInt32(Index) - 1] : null;
                return field ?? throw Errors.Com("Unable to get the PivotFields property of the PivotTable class.");
            }
        }

        public IEnumerator GetEnumerator() => _fields.GetEnumerator();
    }

    /// <summary>Calculated fields are not kept: the collection is empty.</summary>
    public class CalculatedFields : MarshalByRefObject, IEnumerable
    {
        private readonly PivotTable _table;
        internal CalculatedFields(PivotTable table) { _table = table; }
        public ApplicationClass Application => _table.Application;
        public object Parent => _table;
        public int Count => 0;
        public PivotField this[object Index] => throw Errors.SubscriptOutOfRange();
        public IEnumerator GetEnumerator() => Enumerable.Empty<PivotField>().GetEnumerator();
    }

    /// <summary>A field of the cache in a pivot table, or one of the table's data fields.</summary>
    public class PivotField : MarshalByRefObject
    {
        internal static readonly Dictionary<int, string> Functions = new Dictionary<int, string>
        {
            { -4157, "Sum" }, { -4112, "Count" }, { -4106, "Average" }, { -4136, "Max" }, { -4139, "Min" },
        };

        internal readonly PivotTable Table;
        internal int Index;
        internal PivotField DataSource;
        internal int FunctionValue;
        internal string NameValue;
        internal bool Compact = true;
        internal int Form = 1; // xlTabular = 0, xlOutline = 1
        private readonly bool[] _subtotals = new bool[12];
        private int _sort = 1; // xlAscending = 1, xlDescending = 2, xlManual = -4135
        private List<object> _manualOrder;

        internal PivotField(PivotTable table, string sourceName, int index)
        {
            Table = table;
            SourceName = sourceName;
            Index = index;
            _subtotals[0] = true;
        }

        public ApplicationClass Application => Table.Application;
        public PivotTable Parent => Table;
        public string SourceName { get; }
        internal bool IsDataField => DataSource != null;
        internal bool IsNumeric => Table.PivotCache().FieldTypes.ElementAtOrDefault(Index) == typeof(double);

        public string Name
        {
            get => NameValue ?? (IsDataField ? Functions[FunctionValue] + " of " + SourceName : SourceName);
            set => NameValue = value;
        }

        public string Caption => Name;
        public bool IsCalculated => false;
        public string Formula { get; set; } = "";
        /// <summary>
        /// This is kept but never applied, so data fields are always laid out as plain aggregates,
        /// whereas Excel shows them by the chosen calculation, such as percent of total.
        /// </summary>
        public int Calculation { get; set; } = -4143; // xlNormal
        public string NumberFormat { get; set; } = "";
        public bool ShowDetail { get; set; } = true;
        public string SubtotalName { get; set; }

        /// <summary>xlDate = 2, xlNumber = -4145, xlText = -4158.</summary>
        public int DataType => Table.PivotCache().FieldTypes.ElementAtOrDefault(Index) == typeof(DateTime) ? 2 : IsNumeric ? -4145 : -4158;

        public int Function
        {
            get => IsDataField ? FunctionValue : -4157;
            set
            {
                if (!Functions.ContainsKey(value)) throw Errors.Com("Unable to set the Function property of the PivotField class.");
                FunctionValue = value;
                Table.Update();
            }
        }

        public int LayoutForm
        {
            get => Form;
            set { Form = value; Compact = false; Table.Update(); }
        }

        /// <summary>Subtotals(1) is the automatic subtotal; a row field has it unless turned off.</summary>
        public Subtotals Subtotals => new Subtotals(this);
        internal bool this[int index]
        {
            get => _subtotals[index - 1];
            set
            {
                if (value && index == 1) Array.Clear(_subtotals, 1, 11);
                else if (value) _subtotals[0] = false;
                _subtotals[index - 1] = value;
                Table.Update();
            }
        }
        /// <summary>
        /// Any switch that is on gives one subtotal row, computed with the data fields' own
        /// functions, whereas Excel adds one row per chosen function, so that Sum and Count
        /// together give two rows.
        /// </summary>
        internal bool Subtotal => _subtotals.Any(s => s);

        /// <summary>xlHidden = 0, xlRowField = 1, xlDataField = 4 (a data field of this field is added).</summary>
        public int Orientation
        {
            get => IsDataField ? 4 : Table.RowList.Contains(this) ? 1 : Table.DataList.Any(d => d.DataSource == this) ? 4 : 0;
            set
            {
                switch (value)
                {
                    case 0:
                        if (IsDataField) Table.DataList.Remove(this);
                        else { Table.RowList.Remove(this); Table.DataList.RemoveAll(d => d.DataSource == this); }
                        break;
                    case 1:
                        if (IsDataField) throw Errors.Com("Unable to set the Orientation property of the PivotField class.");
                        if (!Table.RowList.Contains(this)) Table.RowList.Add(this);
                        break;
                    case 4:
                        if (!IsDataField) Table.AddDataField(this);
                        return;
                    default:
                        throw Errors.Com("Column and page fields are not kept by this Excel.");
                }
                Table.Update();
            }
        }

        /// <summary>The place of a row field among the row fields, or of a data field among the data fields (from 1).</summary>
        public int Position
        {
            get
            {
                var list = IsDataField ? Table.DataList : Table.RowList;
                return list.IndexOf(this) + 1;
            }
            set
            {
                var list = IsDataField ? Table.DataList : Table.RowList;
                if (!list.Contains(this) || value < 1 || value > list.Count) throw Errors.Com("Unable to set the Position property of the PivotField class.");
                list.Remove(this);
                list.Insert(value - 1, this);
                Table.Update();
            }
        }

        /// <summary>The field's header cell.</summary>
        public Range LabelRange
        {
            get
            {
                var whole = Table.TableRange1.Areas_[0];
                int offset = IsDataField ? Table.RowList.Count + Position - 1 : Table.RowList.All(f => f.Compact) ? 0 : Position - 1;
                return new Range(Table.Parent, new[] { new Area(whole.R1, whole.C1 + Math.Max(0, offset), whole.R1, whole.C1 + Math.Max(0, offset)) });
            }
        }

        /// <summary>The cells of the field's items (a row field) or values (a data field) below the header.</summary>
        public Range DataRange
        {
            get
            {
                var label = LabelRange.Areas_[0];
                var whole = Table.TableRange1.Areas_[0];
                return new Range(Table.Parent, new[] { new Area(Math.Min(whole.R2, label.R1 + 1), label.C1, whole.R2, label.C1) });
            }
        }

        /// <summary>The order of the field's items: xlAscending = 1, xlDescending = 2, xlManual = -4135 (keeps the order shown).</summary>
        public void AutoSort(object Order, object Field, object PivotLine = null, object CustomSubtotal = null)
        {
            int order = Convert.ToInt32(Order);
            _manualOrder = order == -4135 ? Items(Table.PivotCache().Records) : null;
            _sort = order;
            Table.Update();
        }

        public void Delete() => throw Errors.Com("Unable to delete a field of an external source.");

        internal List<object> Items(List<object[]> records)
        {
            var items = records.Select(r => r[Index]).Distinct().ToList();
            if (_sort == -4135 && _manualOrder != null)
                return _manualOrder.Where(items.Contains).Concat(items.Where(i => !_manualOrder.Contains(i)).OrderBy(i => i, ItemComparer.Instance)).ToList();
            var sorted = items.OrderBy(i => i, ItemComparer.Instance);
            return (_sort == 2 ? sorted.Reverse() : sorted).ToList();
        }

        internal object Aggregate(List<object[]> records)
        {
            var values = records.Select(r => r[DataSource.Index]).Where(v => v != null).ToList();
            // Count counts the non-blank values of any type, while the other functions below use
            // only the numeric ones and give a blank when there are none.
            if (FunctionValue == -4112) return (double)values.Count;
            var numbers = values.Where(v => v is IConvertible && !(v is string) && !(v is bool) && !(v is DateTime))
                                .Select(v => Convert.ToDouble(v, CultureInfo.InvariantCulture)).ToList();
            if (numbers.Count == 0) return null;
            switch (FunctionValue)
            {
                case -4106: return numbers.Average();
                case -4136: return numbers.Max();
                case -4139: return numbers.Min();
                default: return numbers.Sum();
            }
        }

        private sealed class ItemComparer : IComparer<object>
        {
            internal static readonly ItemComparer Instance = new ItemComparer();
            public int Compare(object x, object y)
            {
                // As in Excel, blank items sort last and numbers sort before text.
                if (x == null || y == null) return x == null ? (y == null ? 0 : 1) : -1; // (blank) last
                bool xs = x is string, ys = y is string;
                if (xs != ys) return xs ? 1 : -1; // numbers before text
                if (xs) return string.Compare((string)x, (string)y, StringComparison.CurrentCultureIgnoreCase);
                return Comparer<object>.Default.Compare(x is IConvertible && !(x is DateTime) ? Convert.ToDouble(x) : x, y is IConvertible && !(y is DateTime) ? Convert.ToDouble(y) : y);
            }
        }
    }

    /// <summary>A field's twelve subtotal switches, by index from 1 (1 = automatic).</summary>
    public class Subtotals : MarshalByRefObject
    {
        private readonly PivotField _field;
        internal Subtotals(PivotField field) { _field = field; }
        public bool this[object Index]
        {
            get => _field[Check(Index)];
            set => _field[Check(Index)] = value;
        }
        private static int Check(object index)
        {
            int i = Convert.ToInt32(index);
            if (i < 1 || i > 12) throw Errors.Com("Unable to get the Subtotals property of the PivotField class.");
            return i;
        }
    }
}
