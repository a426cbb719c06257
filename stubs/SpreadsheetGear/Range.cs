// Stands in for SpreadsheetGear's ranges (cells, rows, columns, areas, fonts), over the cells of
// a ClosedXML worksheet. Rows and columns count from 0.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ClosedXML.Excel;

namespace SpreadsheetGear
{
    /// <summary>A rectangle of cells, first and last row and column, from 0.</summary>
    internal struct Area
    {
        internal const int MaxRow = 1048575, MaxColumn = 16383;
        internal readonly int R1, C1, R2, C2;

        internal Area(int r1, int c1, int r2, int c2)
        {
            if (r1 < 0 || c1 < 0 || r2 > MaxRow || c2 > MaxColumn || r2 < r1 || c2 < c1)
                throw new ArgumentOutOfRangeException(null, "The range lies outside the sheet.");
            R1 = r1; C1 = c1; R2 = r2; C2 = c2;
        }

        internal static Area Of(IXLRangeAddress a) =>
            new Area(a.FirstAddress.RowNumber - 1, a.FirstAddress.ColumnNumber - 1, a.LastAddress.RowNumber - 1, a.LastAddress.ColumnNumber - 1);

        internal int Rows => R2 - R1 + 1;
        internal int Columns => C2 - C1 + 1;
        internal long Cells => (long)Rows * Columns;
        internal bool WholeColumns => R1 == 0 && R2 == MaxRow;
        internal bool WholeRows => C1 == 0 && C2 == MaxColumn;

        internal Area? Intersect(Area o)
        {
            int r1 = Math.Max(R1, o.R1), c1 = Math.Max(C1, o.C1), r2 = Math.Min(R2, o.R2), c2 = Math.Min(C2, o.C2);
            return r1 <= r2 && c1 <= c2 ? new Area(r1, c1, r2, c2) : (Area?)null;
        }

        internal string Address
        {
            get
            {
                if (WholeColumns && !WholeRows) return "$" + Letters(C1) + ":$" + Letters(C2);
                if (WholeRows && !WholeColumns) return "$" + (R1 + 1) + ":$" + (R2 + 1);
                string first = "$" + Letters(C1) + "$" + (R1 + 1);
                return R1 == R2 && C1 == C2 ? first : first + ":$" + Letters(C2) + "$" + (R2 + 1);
            }
        }

        private static string Letters(int column) => XLHelper.GetColumnLetterFromNumber(column + 1);
    }

    internal enum RangeMode { Cells, Rows, Columns }

    internal sealed class Range : IRange
    {
        private readonly Worksheet _sheet;
        private readonly Area[] _areas;
        private readonly RangeMode _mode;

        internal Range(Worksheet sheet, Area[] areas, RangeMode mode)
        {
            _sheet = sheet;
            _areas = areas;
            _mode = mode;
        }

        private Area First => _areas[0];
        private IXLWorksheet XS => _sheet.Sheet;
        private IXLRange XL(Area a) => XS.Range(a.R1 + 1, a.C1 + 1, a.R2 + 1, a.C2 + 1);
        private IXLCell Cell(int row, int column) => XS.Cell(row + 1, column + 1);
        private Range Make(Area a, RangeMode mode = RangeMode.Cells) => new Range(_sheet, new[] { a }, mode);
        private void Modified() => _sheet.Book.IsModified = true;

        public IWorksheet Worksheet => _sheet;
        public IWorkbookSet WorkbookSet => _sheet.Book.Set;

        public IRange this[int row, int column] => Make(new Area(First.R1 + row, First.C1 + column, First.R1 + row, First.C1 + column));
        public IRange this[int row1, int column1, int row2, int column2] =>
            Make(new Area(First.R1 + row1, First.C1 + column1, First.R1 + row2, First.C1 + column2));

        /// <summary>An address (A1 style, areas split by commas) or a defined name.</summary>
        public IRange this[string address]
        {
            get
            {
                var ranges = XS.Ranges(address).ToList();
                if (ranges.Count == 0) throw new ArgumentException("Not a reference: " + address, nameof(address));
                var sheet = _sheet.Book.Wrap(ranges[0].Worksheet);
                return new Range(sheet, ranges.Select(r => Area.Of(r.RangeAddress)).ToArray(), RangeMode.Cells);
            }
        }

        public void Activate()
        {
            _sheet.Select();
            XS.ActiveCell = Cell(First.R1, First.C1);
        }

        public void Select()
        {
            Activate();
            XS.SelectedRanges.RemoveAll();
            foreach (var a in _areas) XS.SelectedRanges.Add(XL(a));
        }

        public string Address => string.Join(",", _areas.Select(a => a.Address));
        public IAreas Areas => new Areas(this, _areas.Select(a => Make(a)).ToList());

        public int Row => First.R1;
        public int Column => First.C1;
        public int RowCount => First.Rows;
        public int ColumnCount => First.Columns;
        public int CellCount => (int)Math.Min(int.MaxValue, _areas.Sum(a => a.Cells));

        public int Count =>
            _mode == RangeMode.Rows ? _areas.Sum(a => a.Rows) :
            _mode == RangeMode.Columns ? _areas.Sum(a => a.Columns) : CellCount;

        public IRange Cells => new Range(_sheet, _areas, RangeMode.Cells);
        public IRange Rows => new Range(_sheet, _areas, RangeMode.Rows);
        public IRange Columns => new Range(_sheet, _areas, RangeMode.Columns);
        public IRange EntireRow => new Range(_sheet, _areas.Select(a => new Area(a.R1, 0, a.R2, Area.MaxColumn)).ToArray(), RangeMode.Cells);
        public IRange EntireColumn => new Range(_sheet, _areas.Select(a => new Area(0, a.C1, Area.MaxRow, a.C2)).ToArray(), RangeMode.Cells);

        public IRange Offset(int rowOffset, int columnOffset) =>
            new Range(_sheet, _areas.Select(a => new Area(a.R1 + rowOffset, a.C1 + columnOffset, a.R2 + rowOffset, a.C2 + columnOffset)).ToArray(), _mode);

        /// <summary>The cells both ranges cover, or Nothing when they share none.</summary>
        public IRange Intersect(IRange range)
        {
            var other = Same(range);
            var parts = (from a in _areas from b in other._areas let i = a.Intersect(b) where i.HasValue select i.Value).ToArray();
            return parts.Length == 0 ? null : new Range(_sheet, parts, RangeMode.Cells);
        }

        public IRange Union(IRange range) => new Range(_sheet, _areas.Concat(Same(range)._areas).ToArray(), RangeMode.Cells);

        private Range Same(IRange range)
        {
            var other = (Range)range;
            if (other._sheet != _sheet) throw new ArgumentException("The ranges are on different sheets.", nameof(range));
            return other;
        }

        // ---- cells ----

        /// <summary>The cells of an area that exist in the file (used, formatted or written).</summary>
        private IEnumerable<IXLCell> UsedCells(Area a, Func<IXLCell, bool> predicate) =>
            XL(a).CellsUsed(XLCellsUsedOptions.AllContents, c => predicate(c));

        public void Clear() { foreach (var a in _areas) XL(a).Clear(XLClearOptions.All); Modified(); }
        public void ClearContents() { foreach (var a in _areas) XL(a).Clear(XLClearOptions.Contents); Modified(); }
        public void ClearFormats() { foreach (var a in _areas) XL(a).Clear(XLClearOptions.AllFormats); Modified(); }

        public void ClearOutline()
        {
            int lastRow = XS.LastRowUsed(XLCellsUsedOptions.All)?.RowNumber() ?? 0;
            int lastColumn = XS.LastColumnUsed(XLCellsUsedOptions.All)?.ColumnNumber() ?? 0;
            foreach (var a in _areas)
            {
                for (int r = a.R1; r <= Math.Min(a.R2, lastRow - 1); r++) XS.Row(r + 1).OutlineLevel = 0;
                for (int c = a.C1; c <= Math.Min(a.C2, lastColumn - 1); c++) XS.Column(c + 1).OutlineLevel = 0;
            }
            Modified();
        }

        public void AutoFit()
        {
            foreach (var a in _areas)
            {
                if (_mode == RangeMode.Rows) XS.Rows(a.R1 + 1, a.R2 + 1).AdjustToContents();
                else XS.Columns(a.C1 + 1, a.C2 + 1).AdjustToContents();
            }
            Modified();
        }

        public double ColumnWidth
        {
            get => XS.Column(First.C1 + 1).Width;
            set { foreach (var a in _areas) XS.Columns(a.C1 + 1, a.C2 + 1).Width = value; Modified(); }
        }

        /// <summary>Height in points; rows below the last one in use have the sheet's standard height.</summary>
        public double Height
        {
            get
            {
                int last = Math.Min(First.R2, (XS.LastRowUsed(XLCellsUsedOptions.All)?.RowNumber() ?? 0) - 1);
                double h = 0;
                for (int r = First.R1; r <= last; r++) h += XS.Row(r + 1).IsHidden ? 0 : XS.Row(r + 1).Height;
                return h + (First.R2 - Math.Max(last, First.R1 - 1)) * XS.RowHeight;
            }
        }

        /// <summary>Width in points, from the column widths in characters (7 pixels each plus 5).</summary>
        public double Width
        {
            get
            {
                double w = 0;
                for (int c = First.C1; c <= First.C2; c++)
                {
                    var column = XS.Column(c + 1);
                    if (!column.IsHidden) w += (column.Width * 7 + 5) * 0.75;
                }
                return w;
            }
        }

        /// <summary>Columns for a range of columns or of whole columns, otherwise rows; True when all are hidden.</summary>
        private bool ByColumns => _mode == RangeMode.Columns || (_mode == RangeMode.Cells && First.WholeColumns && !First.WholeRows);

        public bool Hidden
        {
            get => ByColumns
                ? _areas.All(a => Enumerable.Range(a.C1 + 1, a.Columns).All(c => XS.Column(c).IsHidden))
                : _areas.All(a => Enumerable.Range(a.R1 + 1, a.Rows).All(r => XS.Row(r).IsHidden));
            set
            {
                foreach (var a in _areas)
                {
                    if (ByColumns) { var cs = XS.Columns(a.C1 + 1, a.C2 + 1); if (value) cs.Hide(); else cs.Unhide(); }
                    else { var rs = XS.Rows(a.R1 + 1, a.R2 + 1); if (value) rs.Hide(); else rs.Unhide(); }
                }
                Modified();
            }
        }

        public bool Locked
        {
            get => Cell(First.R1, First.C1).Style.Protection.Locked;
            set { foreach (var a in _areas) XL(a).Style.Protection.Locked = value; Modified(); }
        }

        public IFont Font => new Font(this);
        internal IXLCell TopLeft => Cell(First.R1, First.C1);
        internal IEnumerable<IXLRange> XLAreas => _areas.Select(XL);
        internal void Touch() => Modified();

        private int FormulaCount => _areas.Sum(a => UsedCells(a, c => c.HasFormula).Count());
        public bool HasFormula => FormulaCount == CellCount;
        public bool HasFormulaDefined { get { int n = FormulaCount; return n == 0 || n == CellCount; } }

        /// <summary>The formula of the first cell with its "=", or the text of its constant.</summary>
        public string Formula
        {
            get => CellValues.Formula(TopLeft);
            set
            {
                foreach (var a in _areas)
                {
                    if (value != null && value.StartsWith("=") && value.Length > 1) XL(a).FormulaA1 = value.Substring(1);
                    else XL(a).Value = CellValues.FromEntry(value);
                }
                Modified();
            }
        }

        /// <summary>One value for a single cell, else a 0-based array of the first area's values.</summary>
        public object Value
        {
            get
            {
                if (First.Cells == 1) return CellValues.Read(_sheet, TopLeft);
                var values = new object[First.Rows, First.Columns];
                foreach (var cell in UsedCells(First, c => true))
                    values[cell.Address.RowNumber - 1 - First.R1, cell.Address.ColumnNumber - 1 - First.C1] = CellValues.Read(_sheet, cell);
                return values;
            }
            set
            {
                if (value is object[,] array)
                {
                    int r0 = array.GetLowerBound(0), c0 = array.GetLowerBound(1);
                    for (int r = 0; r < Math.Min(First.Rows, array.GetLength(0)); r++)
                        for (int c = 0; c < Math.Min(First.Columns, array.GetLength(1)); c++)
                            Cell(First.R1 + r, First.C1 + c).Value = CellValues.ToXL(array[r0 + r, c0 + c]);
                }
                else
                {
                    var v = CellValues.ToXL(value);
                    foreach (var a in _areas) XL(a).Value = v;
                }
                Modified();
            }
        }

        /// <summary>Cells row by row; the rows of Rows; the columns of Columns.</summary>
        public IEnumerator GetEnumerator()
        {
            foreach (var a in _areas)
            {
                if (_mode == RangeMode.Rows)
                    for (int r = a.R1; r <= a.R2; r++) yield return Make(new Area(r, a.C1, r, a.C2));
                else if (_mode == RangeMode.Columns)
                    for (int c = a.C1; c <= a.C2; c++) yield return Make(new Area(a.R1, c, a.R2, c));
                else
                    for (int r = a.R1; r <= a.R2; r++)
                        for (int c = a.C1; c <= a.C2; c++) yield return Make(new Area(r, c, r, c));
            }
        }
    }

    internal sealed class Areas : IAreas
    {
        private readonly Range _range;
        private readonly List<Range> _items;
        internal Areas(Range range, List<Range> items) { _range = range; _items = items; }
        public int Count => _items.Count;
        public IRange this[int index] => _items[index];
        public IWorkbookSet WorkbookSet => _range.WorkbookSet;
    }

    internal sealed class Font : IFont
    {
        private readonly Range _range;
        internal Font(Range range) { _range = range; }

        public bool Bold
        {
            get => _range.TopLeft.Style.Font.Bold;
            set { foreach (var r in _range.XLAreas) r.Style.Font.Bold = value; _range.Touch(); }
        }
    }

    /// <summary>Cell values as the engine gives them: Double, String, Boolean, ValueError, Nothing when empty; dates as serial numbers.</summary>
    internal static class CellValues
    {
        internal static object Read(Worksheet sheet, IXLCell cell)
        {
            // Every read of a cell whose formula calls a registered custom function runs that
            // function again, and its Volatility is never consulted, whereas SpreadsheetGear keeps
            // calculated values between calculations and does not rerun an invariant function on
            // each read.
            if (cell.HasFormula && Evaluator.CallsCustomFunction(sheet, cell.FormulaA1))
                return Evaluator.Evaluate(sheet, cell.FormulaA1, cell.Address.ToString());
            XLCellValue v;
            try { v = cell.Value; }
            catch (Exception) { return ValueError.Name; } // a formula ClosedXML cannot take
            return ToObject(v);
        }

        internal static object ToObject(XLCellValue v)
        {
            switch (v.Type)
            {
                case XLDataType.Blank: return null;
                case XLDataType.Boolean: return v.GetBoolean();
                case XLDataType.Number: return v.GetNumber();
                case XLDataType.Text: return v.GetText();
                case XLDataType.Error: return ToError(v.GetError());
                case XLDataType.DateTime: return v.GetDateTime().ToOADate();
                case XLDataType.TimeSpan: return v.GetTimeSpan().TotalDays;
                default: return v.ToString(CultureInfo.InvariantCulture);
            }
        }

        internal static ValueError ToError(XLError e)
        {
            switch (e)
            {
                case XLError.NullValue: return ValueError.Null;
                case XLError.DivisionByZero: return ValueError.Div0;
                case XLError.IncompatibleValue: return ValueError.Value;
                case XLError.CellReference: return ValueError.Ref;
                case XLError.NameNotRecognized: return ValueError.Name;
                case XLError.NumberInvalid: return ValueError.Num;
                default: return ValueError.NA;
            }
        }

        /// <summary>The literal Excel reads for an error; GetData has none and reads as #N/A.</summary>
        internal static string ErrorLiteral(ValueError e)
        {
            switch (e)
            {
                case ValueError.Null: return "#NULL!";
                case ValueError.Div0: return "#DIV/0!";
                case ValueError.Value: return "#VALUE!";
                case ValueError.Ref: return "#REF!";
                case ValueError.Name: return "#NAME?";
                case ValueError.Num: return "#NUM!";
                default: return "#N/A";
            }
        }

        private static XLError FromError(ValueError e)
        {
            switch (e)
            {
                case ValueError.Null: return XLError.NullValue;
                case ValueError.Div0: return XLError.DivisionByZero;
                case ValueError.Value: return XLError.IncompatibleValue;
                case ValueError.Ref: return XLError.CellReference;
                case ValueError.Name: return XLError.NameNotRecognized;
                case ValueError.Num: return XLError.NumberInvalid;
                default: return XLError.NoValueAvailable;
            }
        }

        internal static XLCellValue ToXL(object value)
        {
            switch (value)
            {
                case null: return Blank.Value;
                case DBNull _: return Blank.Value;
                case string s: return s;
                case bool b: return b;
                case DateTime d: return d;
                case TimeSpan t: return t;
                case ValueError e: return FromError(e);
                case char ch: return ch.ToString();
                default:
                    if (value is IConvertible) return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                    return value.ToString();
            }
        }

        /// <summary>Text typed into a cell: a number, TRUE or FALSE, or text ("'" keeps it text).</summary>
        internal static XLCellValue FromEntry(string text)
        {
            if (string.IsNullOrEmpty(text)) return Blank.Value;
            if (text.StartsWith("'")) return text.Substring(1);
            // Numbers are parsed with the thread's current culture, where SpreadsheetGear uses the
            // culture of the workbook set; entries such as dates, times, percents or currency
            // amounts are not recognized here and stay text, unlike in the engine's own entry
            // parsing.
            if (double.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out var d)) return d;
            if (string.Equals(text, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(text, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
            return text;
        }

        internal static string Formula(IXLCell cell)
        {
            if (cell.HasFormula) return "=" + cell.FormulaA1;
            var v = ToObject(cell.Value);
            switch (v)
            {
                case null: return "";
                case bool b: return b ? "TRUE" : "FALSE";
                case double d: return d.ToString("R", CultureInfo.InvariantCulture);
                case ValueError e: return ErrorLiteral(e);
                default: return v.ToString();
            }
        }
    }
}
