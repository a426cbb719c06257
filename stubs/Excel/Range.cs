// Stands in for Excel's Range object: one or more rectangular areas of a worksheet. Values,
// formulas, number formats, fonts, fills and borders are kept per cell in the ClosedXML sheet,
// and ClosedXML calculates the formulas. Excel's parameterised properties (Cells, Rows, Columns,
// Offset, Resize, Borders ...) are methods here, which late binding calls the same way.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    /// <summary>
    /// Keeps a range as a list of rectangular areas on one worksheet, and each range built with a
    /// sheet is registered there through a weak reference. When Delete or Insert moves cells, the
    /// sheet passes the moved block to each live range, and Moved shifts, grows or shrinks its
    /// areas. Many members accept Excel's arguments but ignore some of them or return fixed values,
    /// as noted below.
    /// </summary>
    public struct Area
    {
        public readonly int R1, C1, R2, C2;
        public Area(int r1, int c1, int r2, int c2) { R1 = r1; C1 = c1; R2 = r2; C2 = c2; }
        public int RowCount => R2 - R1 + 1;
        public int ColumnCount => C2 - C1 + 1;
        public bool Contains(int r, int c) => r >= R1 && r <= R2 && c >= C1 && c <= C2;
        public bool FullRows => C1 == 1 && C2 == Worksheet.MaxColumns;
        public bool FullColumns => R1 == 1 && R2 == Worksheet.MaxRows;
    }

    public enum RangeMode { Cells, Rows, Columns }

    public partial class Range : MarshalByRefObject, IEnumerable
    {
        internal readonly Worksheet Sheet;
        internal readonly Area[] Areas_;
        internal readonly RangeMode Mode;

        internal Range(Worksheet sheet, IEnumerable<Area> areas, RangeMode mode = RangeMode.Cells)
        {
            Sheet = sheet;
            Areas_ = areas.ToArray();
            Mode = mode;
            sheet?.Track(this);
        }

        /// <summary>
        /// Follows its cells when cells are deleted or inserted (shift: rows or columns deleted,
        /// when negative, or inserted at block), as Excel's ranges do: a range across the whole
        /// moved block moves, or grows or shrinks where the block cuts it.
        /// </summary>
        internal void Follow(Area block, bool rows, int shift)
        {
            for (int i = 0; i < Areas_.Length; i++)
            {
                var moved = Moved(Areas_[i], block, rows, shift);
                if (moved.HasValue) Areas_[i] = moved.Value;
            }
        }

        /// <summary>Where an area goes when cells move (Nothing: it stays, or is deleted whole).</summary>
        internal static Area? Moved(Area a, Area block, bool rows, int shift)
        {
            // Rows move (up or down) within the block's columns; columns within its rows.
            int lo = rows ? a.R1 : a.C1, hi = rows ? a.R2 : a.C2;
            int crossLo = rows ? a.C1 : a.R1, crossHi = rows ? a.C2 : a.R2;
            int blockLo = rows ? block.R1 : block.C1, blockCrossLo = rows ? block.C1 : block.R1, blockCrossHi = rows ? block.C2 : block.R2;
            if (crossLo < blockCrossLo || crossHi > blockCrossHi) return null;
            if (shift > 0)
            {
                if (hi < blockLo) return null;
                if (lo >= blockLo) lo += shift;
                hi += shift;
            }
            else
            {
                int n = -shift, d2 = blockLo + n - 1;
                if (hi < blockLo || lo >= blockLo && hi <= d2) return null;
                lo = lo > d2 ? lo - n : Math.Min(lo, blockLo);
                hi = hi > d2 ? hi - n : blockLo - 1;
            }
            return rows ? new Area(lo, a.C1, hi, a.C2) : new Area(a.R1, lo, a.R2, hi);
        }

        private Area First => Areas_[0];
        private IXLWorksheet Xl => Sheet.Sheet;
        private Range Make(Area a, RangeMode mode = RangeMode.Cells) => new Range(Sheet, new[] { a }, mode);
        private Range Cell(int r, int c) => Make(new Area(r, c, r, c));

        public ApplicationClass Application => Sheet.Application;
        public Worksheet Parent => Sheet;
        public Worksheet Worksheet => Sheet;
        public int Row => First.R1;
        public int Column => First.C1;

        public int Count
        {
            get
            {
                long n = Mode == RangeMode.Rows ? Areas_.Sum(a => (long)a.RowCount)
                    : Mode == RangeMode.Columns ? Areas_.Sum(a => (long)a.ColumnCount)
                    : Areas_.Sum(a => (long)a.RowCount * a.ColumnCount);
                if (n > int.MaxValue) throw new COMException("Overflow", unchecked((int)0x8002000A)); // DISP_E_OVERFLOW, as Excel
                return (int)n;
            }
        }

        public double CountLarge => Areas_.Sum(a => (double)a.RowCount * a.ColumnCount);

        // ---- navigation ----

        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                var a = First;
                if (Mode == RangeMode.Rows && ColumnIndex == null)
                {
                    int i = Convert.ToInt32(RowIndex);
                    return Make(new Area(a.R1 + i - 1, a.C1, a.R1 + i - 1, a.C2), RangeMode.Rows);
                }
                if (Mode == RangeMode.Columns && ColumnIndex == null)
                {
                    int i = RowIndex is string s ? AddressParser.ColumnNumber(s) - a.C1 + 1 : Convert.ToInt32(RowIndex);
                    return Make(new Area(a.R1, a.C1 + i - 1, a.R2, a.C1 + i - 1), RangeMode.Columns);
                }
                if (ColumnIndex == null)
                {
                    // One index counts cells row by row within the range's width.
                    int i = Convert.ToInt32(RowIndex) - 1;
                    int w = a.ColumnCount;
                    return Cell(a.R1 + i / w, a.C1 + i % w);
                }
                int col = ColumnIndex is string cs ? AddressParser.ColumnNumber(cs) : Convert.ToInt32(ColumnIndex);
                int row = RowIndex == null ? 1 : Convert.ToInt32(RowIndex);
                if (RowIndex == null) return Make(new Area(a.R1, a.C1 + col - 1, a.R2, a.C1 + col - 1));
                return Cell(a.R1 + row - 1, a.C1 + col - 1);
            }
        }

        public Range Cells(object RowIndex = null, object ColumnIndex = null)
        {
            var all = new Range(Sheet, Areas_);
            return RowIndex == null && ColumnIndex == null ? all : all[RowIndex, ColumnIndex];
        }

        public Range Rows(object RowIndex = null)
        {
            var rows = new Range(Sheet, Areas_, RangeMode.Rows);
            return RowIndex == null ? rows : rows[RowIndex];
        }

        public Range Columns(object ColumnIndex = null)
        {
            var cols = new Range(Sheet, Areas_, RangeMode.Columns);
            return ColumnIndex == null ? cols : cols[ColumnIndex];
        }

        public Range Offset(object RowOffset = null, object ColumnOffset = null)
        {
            int dr = RowOffset == null ? 0 : Convert.ToInt32(RowOffset), dc = ColumnOffset == null ? 0 : Convert.ToInt32(ColumnOffset);
            var moved = Areas_.Select(a => new Area(a.R1 + dr, a.C1 + dc, a.R2 + dr, a.C2 + dc)).ToArray();
            if (moved.Any(a => a.R1 < 1 || a.C1 < 1 || a.R2 > Worksheet.MaxRows || a.C2 > Worksheet.MaxColumns)) throw Errors.Com();
            return new Range(Sheet, moved, Mode);
        }

        public Range Resize(object RowSize = null, object ColumnSize = null)
        {
            var a = First;
            int rows = RowSize == null ? a.RowCount : Convert.ToInt32(RowSize), cols = ColumnSize == null ? a.ColumnCount : Convert.ToInt32(ColumnSize);
            if (rows < 1 || cols < 1 || a.R1 + rows - 1 > Worksheet.MaxRows || a.C1 + cols - 1 > Worksheet.MaxColumns) throw Errors.Com();
            return Make(new Area(a.R1, a.C1, a.R1 + rows - 1, a.C1 + cols - 1));
        }

        public Range EntireRow => new Range(Sheet, Areas_.Select(a => new Area(a.R1, 1, a.R2, Worksheet.MaxColumns)), RangeMode.Rows);
        public Range EntireColumn => new Range(Sheet, Areas_.Select(a => new Area(1, a.C1, Worksheet.MaxRows, a.C2)), RangeMode.Columns);
        public Areas Areas => new Areas(this);
        public Range MergeArea
        {
            get
            {
                var m = Xl.Cell(Row, Column).MergedRange();
                return m == null ? Cell(Row, Column) : Make(ToArea(m));
            }
        }
        public object MergeCells => Xl.Cell(Row, Column).IsMerged();

        public Range CurrentRegion
        {
            get
            {
                var a = new Area(Row, Column, Row, Column);
                bool grown = true;
                while (grown)
                {
                    grown = false;
                    int r1 = Math.Max(1, a.R1 - 1), r2 = Math.Min(Worksheet.MaxRows, a.R2 + 1);
                    int c1 = Math.Max(1, a.C1 - 1), c2 = Math.Min(Worksheet.MaxColumns, a.C2 + 1);
                    if (a.R1 > 1 && AnyFilled(a.R1 - 1, c1, a.R1 - 1, c2)) { a = new Area(a.R1 - 1, a.C1, a.R2, a.C2); grown = true; }
                    if (a.R2 < Worksheet.MaxRows && AnyFilled(a.R2 + 1, c1, a.R2 + 1, c2)) { a = new Area(a.R1, a.C1, a.R2 + 1, a.C2); grown = true; }
                    if (a.C1 > 1 && AnyFilled(r1, a.C1 - 1, r2, a.C1 - 1)) { a = new Area(a.R1, a.C1 - 1, a.R2, a.C2); grown = true; }
                    if (a.C2 < Worksheet.MaxColumns && AnyFilled(r1, a.C2 + 1, r2, a.C2 + 1)) { a = new Area(a.R1, a.C1, a.R2, a.C2 + 1); grown = true; }
                }
                return Make(a);
            }
        }

        private bool AnyFilled(int r1, int c1, int r2, int c2) => Xl.Range(r1, c1, r2, c2).CellsUsed(XLCellsUsedOptions.Contents).Any();

        private bool Filled(int r, int c) => !Xl.Cell(r, c).IsEmpty(XLCellsUsedOptions.Contents);

        public Range End(object Direction)
        {
            int dir = Convert.ToInt32(Direction);
            int dr = dir == -4162 ? -1 : dir == -4121 ? 1 : 0;  // xlUp, xlDown
            int dc = dir == -4159 ? -1 : dir == -4161 ? 1 : 0;  // xlToLeft, xlToRight
            int r = Row, c = Column;
            bool In(int rr, int cc) => rr >= 1 && cc >= 1 && rr <= Worksheet.MaxRows && cc <= Worksheet.MaxColumns;
            if (Filled(r, c) && In(r + dr, c + dc) && Filled(r + dr, c + dc))
            {
                while (In(r + dr, c + dc) && Filled(r + dr, c + dc)) { r += dr; c += dc; }
            }
            else
            {
                // Jump to the next filled cell, or to the sheet's edge. Only used cells are looked at.
                var used = Xl.RangeUsed(XLCellsUsedOptions.Contents);
                int limitR = dr > 0 ? (used == null ? r : used.LastRow().RowNumber()) : 1;
                int limitC = dc > 0 ? (used == null ? c : used.LastColumn().ColumnNumber()) : 1;
                while (In(r + dr, c + dc))
                {
                    r += dr; c += dc;
                    if (Filled(r, c)) return Cell(r, c);
                    if ((dr > 0 && r >= limitR) || (dc > 0 && c >= limitC)) { r = dr > 0 ? Worksheet.MaxRows : r; c = dc > 0 ? Worksheet.MaxColumns : c; break; }
                }
            }
            return Cell(r, c);
        }

        internal Range IntersectWith(Range other)
        {
            if (other.Sheet != Sheet) throw Errors.Com();
            var list = new List<Area>();
            foreach (var a in Areas_)
                foreach (var b in other.Areas_)
                {
                    int r1 = Math.Max(a.R1, b.R1), c1 = Math.Max(a.C1, b.C1), r2 = Math.Min(a.R2, b.R2), c2 = Math.Min(a.C2, b.C2);
                    if (r1 <= r2 && c1 <= c2) list.Add(new Area(r1, c1, r2, c2));
                }
            return list.Count == 0 ? null : new Range(Sheet, list);
        }

        // ---- cells ----

        internal IEnumerable<IXLCell> XlCells()
        {
            foreach (var a in Areas_)
            {
                if (a.FullRows || a.FullColumns)
                {
                    foreach (var c in Xl.Range(a.R1, a.C1, a.R2, a.C2).CellsUsed(XLCellsUsedOptions.All)) yield return c;
                }
                else
                {
                    for (int r = a.R1; r <= a.R2; r++)
                        for (int c = a.C1; c <= a.C2; c++)
                            yield return Xl.Cell(r, c);
                }
            }
        }

        internal IEnumerable<IXLRangeBase> XlRanges()
        {
            foreach (var a in Areas_)
            {
                if (a.FullColumns) yield return Xl.Range(1, a.C1, Worksheet.MaxRows, a.C2);
                else yield return Xl.Range(a.R1, a.C1, a.R2, a.C2);
            }
        }

        internal IEnumerable<IXLStyle> Styles()
        {
            foreach (var a in Areas_)
            {
                if (a.FullColumns && a.FullRows) { yield return Xl.Style; }
                else if (a.FullColumns) { foreach (var col in Xl.Columns(a.C1, a.C2)) yield return col.Style; }
                else if (a.FullRows) { foreach (var row in Xl.Rows(a.R1, a.R2)) yield return row.Style; }
                else yield return Xl.Range(a.R1, a.C1, a.R2, a.C2).Style;
            }
        }

        internal IXLStyle FirstStyle => Xl.Cell(Row, Column).Style;

        private object Grid(Func<IXLCell, object> read)
        {
            var a = First;
            if (a.RowCount == 1 && a.ColumnCount == 1) return read(Xl.Cell(a.R1, a.C1));
            if (a.FullRows || a.FullColumns)
            {
                // A whole row or column: the used part, as Excel would give it cell by cell.
                var used = Xl.RangeUsed(XLCellsUsedOptions.Contents);
                int r2 = used == null ? a.R1 : Math.Min(a.R2, Math.Max(a.R1, used.LastRow().RowNumber()));
                int c2 = used == null ? a.C1 : Math.Min(a.C2, Math.Max(a.C1, used.LastColumn().ColumnNumber()));
                a = new Area(a.R1, a.C1, r2, c2);
            }
            var arr = Array.CreateInstance(typeof(object), new[] { a.RowCount, a.ColumnCount }, new[] { 1, 1 });
            for (int r = 0; r < a.RowCount; r++)
                for (int c = 0; c < a.ColumnCount; c++)
                    arr.SetValue(read(Xl.Cell(a.R1 + r, a.C1 + c)), r + 1, c + 1);
            return arr;
        }

        private void Write(object value, Action<IXLCell, object> write)
        {
            Sheet.CheckWritable();
            if (value is Array arr && arr.Rank == 2)
            {
                var a = First;
                int r0 = arr.GetLowerBound(0), c0 = arr.GetLowerBound(1);
                for (int r = 0; r < a.RowCount; r++)
                    for (int c = 0; c < a.ColumnCount; c++)
                    {
                        int rr = arr.GetLength(0) == 1 ? 0 : r, cc = arr.GetLength(1) == 1 ? 0 : c;
                        bool inside = rr < arr.GetLength(0) && cc < arr.GetLength(1);
                        write(Xl.Cell(a.R1 + r, a.C1 + c), inside ? arr.GetValue(r0 + rr, c0 + cc) : CellValues.ErrorCode(XLError.NoValueAvailable));
                    }
            }
            else if (value is Array arr1 && arr1.Rank == 1)
            {
                var a = First;
                int i0 = arr1.GetLowerBound(0);
                for (int r = 0; r < a.RowCount; r++)
                    for (int c = 0; c < a.ColumnCount; c++)
                        write(Xl.Cell(a.R1 + r, a.C1 + c), c < arr1.Length ? arr1.GetValue(i0 + c) : CellValues.ErrorCode(XLError.NoValueAvailable));
            }
            else
            {
                foreach (var a in Areas_)
                    for (int r = a.R1; r <= a.R2; r++)
                        for (int c = a.C1; c <= a.C2; c++)
                            write(Xl.Cell(r, c), value);
            }
            Changed();
        }

        private void Changed()
        {
            Sheet.Book.Saved = false;
            Application.RaiseEvent("SheetChange", Sheet, this);
        }

        private bool Manual => Application.IsCalculationManual;

        public object Value
        {
            get => Grid(c => CellValues.Read(Sheet, c, false));
            set => Write(value, CellValues.Write);
        }

        public object Value2
        {
            get => Grid(c => CellValues.Read(Sheet, c, true));
            set => Write(value, CellValues.Write);
        }

        public object Formula
        {
            get => Grid(CellValues.Formula);
            set => Write(value, CellValues.WriteFormula);
        }

        /// <summary>
        /// All three return and set the same text as Formula in this stub, unlike Excel, where
        /// FormulaLocal and Formula2Local use the user's language for function names and list
        /// separators.
        /// </summary>
        public object Formula2 { get => Formula; set => Formula = value; }
        public object FormulaLocal { get => Formula; set => Formula = value; }
        public object Formula2Local { get => Formula; set => Formula = value; }

        public object FormulaR1C1
        {
            get => Grid(c => c.HasFormula ? "=" + c.FormulaR1C1 : CellValues.Formula(c));
            set => Write(value, (c, v) => { if (v is string s && s.StartsWith("=")) c.FormulaR1C1 = s.Substring(1); else CellValues.Write(c, v); });
        }

        public object HasFormula
        {
            get
            {
                var cells = XlCells().ToList();
                int n = cells.Count(c => c.HasFormula);
                return n == 0 ? (object)false : n == cells.Count ? (object)true : DBNull.Value;
            }
        }

        public object Text
        {
            get
            {
                // Only the first cell is read here, and a column too narrow for the value still
                // gives the full text, unlike Excel, which gives Null for a multi-cell range whose
                // texts differ and shows number signs when a number does not fit.
                var c = Xl.Cell(Row, Column);
                if (c.HasFormula && (Manual || new AddInFunctions(Sheet, c).Calls(c.FormulaA1))) return CellValues.Read(Sheet, c, false)?.ToString() ?? "";
                return c.GetFormattedString(CultureInfo.CurrentCulture);
            }
        }

        public object NumberFormat
        {
            get
            {
                var formats = XlCells().Take(100000).Select(CellValues.NumberFormat).Distinct().ToList();
                if (formats.Count == 0) return CellValues.NumberFormat(Xl.Cell(Row, Column));
                return formats.Count == 1 ? (object)formats[0] : DBNull.Value;
            }
            set
            {
                var f = Convert.ToString(value);
                foreach (var s in Styles()) s.NumberFormat.Format = f == "General" ? "" : f;
            }
        }

        /// <summary>
        /// Gives the same format code as NumberFormat in this stub, unlike Excel, which writes it
        /// in the user's language.
        /// </summary>
        public object NumberFormatLocal { get => NumberFormat; set => NumberFormat = value; }

        /// <summary>
        /// RelativeTo is ignored in this stub, unlike Excel, which counts relative R1C1 references
        /// from the cell it names.
        /// </summary>
        public string Address(object RowAbsolute = null, object ColumnAbsolute = null, object ReferenceStyle = null, object External = null, object RelativeTo = null)
        {
            bool ra = RowAbsolute == null || Convert.ToBoolean(RowAbsolute), ca = ColumnAbsolute == null || Convert.ToBoolean(ColumnAbsolute);
            bool r1c1 = ReferenceStyle != null && Convert.ToInt32(ReferenceStyle) == -4150;
            var text = string.Join(",", Areas_.Select(a => AddressParser.Format(a, ra, ca, r1c1)));
            if (External != null && Convert.ToBoolean(External))
                text = "[" + Sheet.Book.Name + "]" + AddressParser.QuoteSheet(Sheet.Name) + "!" + text;
            return text;
        }

        /// <summary>
        /// Same text as Address in this stub, unlike Excel, which uses the local letters for R1C1
        /// references.
        /// </summary>
        public string AddressLocal(object RowAbsolute = null, object ColumnAbsolute = null, object ReferenceStyle = null, object External = null, object RelativeTo = null)
            => Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo);

        // ---- editing ----

        public object Clear()
        {
            Sheet.CheckWritable();
            PivotTable.RemoveCleared(Sheet, Areas_);
            foreach (var r in XlRanges()) r.Clear(XLClearOptions.All);
            Changed();
            return true;
        }

        public object ClearContents()
        {
            Sheet.CheckWritable();
            PivotTable.RemoveCleared(Sheet, Areas_);
            foreach (var r in XlRanges()) r.Clear(XLClearOptions.Contents);
            Changed();
            return true;
        }

        public object ClearFormats()
        {
            foreach (var r in XlRanges()) r.Clear(XLClearOptions.AllFormats);
            return true;
        }

        /// <summary>
        /// The body is empty in this stub, unlike Excel, which removes the range's row and column
        /// grouping.
        /// </summary>
        public void ClearOutline() { }

        public object Copy(object Destination = null)
        {
            if (Destination == null)
            {
                Application.Clipboard = this;
                return true;
            }
            var dest = (Range)Destination;
            var src = Xl.Range(Row, Column, First.R2, First.C2);
            src.CopyTo(dest.Sheet.Sheet.Cell(dest.Row, dest.Column));
            dest.Sheet.Book.Saved = false;
            Application.RaiseEvent("SheetChange", dest.Sheet, dest.Resize(First.RowCount, First.ColumnCount));
            return true;
        }

        public object Cut(object Destination = null)
        {
            if (Destination == null) { Application.Clipboard = this; return true; }
            // The references to the cut cells follow them (Arrows.cs).
            FormulaReferences.Cut(this, (Range)Destination, () => { Copy(Destination); Clear(); });
            return true;
        }

        /// <summary>
        /// Operation, SkipBlanks and Transpose are ignored in this stub, unlike Excel, which adds,
        /// subtracts, multiplies or divides into the target, leaves blank source cells out, or
        /// swaps rows and columns.
        /// </summary>
        public object PasteSpecial(object Paste = null, object Operation = null, object SkipBlanks = null, object Transpose = null)
        {
            var source = Application.Clipboard ?? throw Errors.Com();
            int kind = Paste == null ? -4104 : Convert.ToInt32(Paste);
            var a = source.First;
            for (int r = 0; r < a.RowCount; r++)
                for (int c = 0; c < a.ColumnCount; c++)
                {
                    var from = source.Sheet.Sheet.Cell(a.R1 + r, a.C1 + c);
                    var to = Xl.Cell(Row + r, Column + c);
                    if (kind == -4163) CellValues.Write(to, CellValues.Read(source.Sheet, from, true)); // xlPasteValues
                    else if (kind == -4122) to.Style = from.Style; // xlPasteFormats
                    else to.CopyFrom(from);
                }
            Changed();
            return true;
        }

        public object Delete(object Shift = null)
        {
            Sheet.CheckWritable();
            FormulaReferences.Keep(Sheet.Book, Sheet, () => DeleteAreas(Shift));
            Changed();
            return true;
        }

        private void DeleteAreas(object Shift)
        {
            foreach (var a in Areas_.ToList().OrderByDescending(x => x.R1))
            {
                bool left = !a.FullRows && (a.FullColumns || Shift != null && Convert.ToInt32(Shift) == -4159);
                if (a.FullRows) Xl.Rows(a.R1, a.R2).Delete();
                else if (a.FullColumns) Xl.Columns(a.C1, a.C2).Delete();
                else if (left)
                    Sideways(a, -a.ColumnCount, () => Xl.Range(a.R1, a.C1, a.R2, a.C2).Delete(XLShiftDeletedCells.ShiftCellsLeft));
                else Xl.Range(a.R1, a.C1, a.R2, a.C2).Delete(XLShiftDeletedCells.ShiftCellsUp);
                Sheet.Moved(a, !left, left ? -a.ColumnCount : -a.RowCount);
            }
        }

        private static readonly System.Text.RegularExpressions.Regex NameReference = new System.Text.RegularExpressions.Regex(
            @"^(?:(?<sheet>'(?:[^']|'')+'|[^!'=]+)!)?\$?(?<c1>[A-Z]{1,3})\$?(?<r1>\d+)(?::\$?(?<c2>[A-Z]{1,3})\$?(?<r2>\d+))?$");

        /// <summary>
        /// Moves cells sideways (shift: columns inserted before the area, or deleted from it when
        /// negative). ClosedXML cannot move defined names when cells move sideways (it gives them an
        /// empty formula), so the names are taken out meanwhile and put back, a range of this sheet
        /// on the moved rows moved or resized as Excel moves it.
        /// </summary>
        private void Sideways(Area area, int shift, Action move)
        {
            var all = new[] { Sheet.Book.Book.DefinedNames }.Concat(Sheet.Book.SheetList.Select(s => s.Sheet.DefinedNames))
                .SelectMany(names => names.ToList().Select(n => new { names, n.Name, n.RefersTo, n.Comment, n.Visible, Local = names != Sheet.Book.Book.DefinedNames && names == Xl.DefinedNames })).ToList();
            foreach (var n in all) n.names.Delete(n.Name);
            move();
            foreach (var n in all)
            {
                var added = n.names.Add(n.Name, Moved(n.RefersTo, n.Local, area, shift));
                added.Comment = n.Comment;
                added.Visible = n.Visible;
            }
        }

        private string Moved(string refersTo, bool local, Area area, int shift)
        {
            var m = NameReference.Match(refersTo ?? "");
            if (!m.Success) return refersTo;
            var sheet = m.Groups["sheet"].Success ? m.Groups["sheet"].Value.Trim('\'').Replace("''", "'") : null;
            if (sheet == null ? !local : !string.Equals(sheet, Sheet.Name, StringComparison.OrdinalIgnoreCase)) return refersTo;
            int c1 = XLHelper.GetColumnNumberFromLetter(m.Groups["c1"].Value), r1 = int.Parse(m.Groups["r1"].Value);
            var named = new Area(r1, c1, m.Groups["r2"].Success ? int.Parse(m.Groups["r2"].Value) : r1,
                m.Groups["c2"].Success ? XLHelper.GetColumnNumberFromLetter(m.Groups["c2"].Value) : c1);
            var moved = Moved(named, area, false, shift);
            if (moved == null) return shift < 0 && named.R1 >= area.R1 && named.R2 <= area.R2 && named.C1 >= area.C1 && named.C2 < area.C1 - shift ? "#REF!" : refersTo;
            var to = moved.Value;
            var prefix = m.Groups["sheet"].Success ? m.Groups["sheet"].Value + "!" : "";
            var first = "$" + XLHelper.GetColumnLetterFromNumber(to.C1) + "$" + to.R1;
            return prefix + first + (m.Groups["c2"].Success ? ":$" + XLHelper.GetColumnLetterFromNumber(to.C2) + "$" + to.R2 : "");
        }

        public object Insert(object Shift = null, object CopyOrigin = null)
        {
            Sheet.CheckWritable();
            var a = First;
            bool right = !a.FullRows && (a.FullColumns || Shift != null && Convert.ToInt32(Shift) == -4161);
            FormulaReferences.Keep(Sheet.Book, Sheet, () =>
            {
                if (a.FullRows) Xl.Row(a.R1).InsertRowsAbove(a.RowCount);
                else if (a.FullColumns) Xl.Column(a.C1).InsertColumnsBefore(a.ColumnCount);
                else if (right) Sideways(a, a.ColumnCount, () => Xl.Range(a.R1, a.C1, a.R2, a.C2).InsertColumnsBefore(a.ColumnCount));
                else Xl.Range(a.R1, a.C1, a.R2, a.C2).InsertRowsAbove(a.RowCount);
            });
            Sheet.Moved(a, !right, right ? a.ColumnCount : a.RowCount);
            Changed();
            return true;
        }

        /// <summary>
        /// Type is ignored and the source cells are repeated in a cycle in this stub, unlike Excel,
        /// whose default fill extends series. For example, a source of 1 and 2 gives 1, 2, 1, 2
        /// here, where Excel gives 1, 2, 3, 4.
        /// </summary>
        public object AutoFill(object Destination, object Type = null)
        {
            var dest = (Range)Destination;
            var a = First;
            var d = dest.First;
            for (int r = d.R1; r <= d.R2; r++)
                for (int c = d.C1; c <= d.C2; c++)
                {
                    if (a.Contains(r, c)) continue;
                    var from = Xl.Cell(a.R1 + ((r - a.R1) % a.RowCount + a.RowCount) % a.RowCount, a.C1 + ((c - a.C1) % a.ColumnCount + a.ColumnCount) % a.ColumnCount);
                    Xl.Cell(r, c).CopyFrom(from);
                }
            Application.RaiseEvent("SheetChange", Sheet, dest);
            return true;
        }

        /// <summary>
        /// SearchOrder, MatchByte, SearchFormat and ReplaceFormat are ignored in this stub, unlike
        /// Excel, which can also match and replace cell formats.
        /// </summary>
        public object Replace(object What, object Replacement, object LookAt = null, object SearchOrder = null, object MatchCase = null,
            object MatchByte = null, object SearchFormat = null, object ReplaceFormat = null)
        {
            string what = Convert.ToString(What), with = Convert.ToString(Replacement);
            bool whole = LookAt != null && Convert.ToInt32(LookAt) == 1;
            var cmp = MatchCase != null && Convert.ToBoolean(MatchCase) ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            foreach (var cell in XlCells().Where(c => !c.IsEmpty(XLCellsUsedOptions.Contents)).ToList())
            {
                var text = Convert.ToString(CellValues.Formula(cell));
                string result;
                if (whole) result = string.Equals(text, what, cmp) ? with : null;
                else result = text.IndexOf(what, cmp) >= 0 ? ReplaceAll(text, what, with, cmp) : null;
                if (result != null) CellValues.WriteFormula(cell, result);
            }
            Changed();
            return true;
        }

        private static string ReplaceAll(string text, string what, string with, StringComparison cmp)
        {
            int i;
            int start = 0;
            while ((i = text.IndexOf(what, start, cmp)) >= 0) { text = text.Substring(0, i) + with + text.Substring(i + what.Length); start = i + with.Length; }
            return text;
        }

        /// <summary>Merges the range, or each of its rows on its own when Across is true.</summary>
        public object Merge(object Across = null)
        {
            bool across = Across != null && Convert.ToBoolean(Across);
            foreach (var r in XlRanges())
                foreach (var part in across ? ((IXLRange)r).Rows().Select(row => row.AsRange()) : new[] { (IXLRange)r }) part.Merge();
            return true;
        }

        public object UnMerge()
        {
            foreach (var r in XlRanges()) ((IXLRange)r).Unmerge();
            return true;
        }

        // ---- find ----

        private object[] _lastFind;

        public Range Find(object What, object After = null, object LookIn = null, object LookAt = null, object SearchOrder = null,
            object SearchDirection = null, object MatchCase = null, object MatchByte = null, object SearchFormat = null)
        {
            _lastFind = new[] { What, LookIn, LookAt, SearchOrder, SearchDirection, MatchCase };
            string what = Convert.ToString(What);
            bool formulas = LookIn != null && Convert.ToInt32(LookIn) == -4123;          // xlFormulas
            bool whole = LookAt != null && Convert.ToInt32(LookAt) == 1;                 // xlWhole
            bool byColumns = SearchOrder != null && Convert.ToInt32(SearchOrder) == 2;   // xlByColumns
            bool previous = SearchDirection != null && Convert.ToInt32(SearchDirection) == 2; // xlPrevious
            var cmp = MatchCase != null && Convert.ToBoolean(MatchCase) ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;

            var candidates = new List<Tuple<int, int>>();
            foreach (var a in Areas_)
                foreach (var cell in Xl.Range(a.R1, a.C1, a.R2, a.C2).CellsUsed(XLCellsUsedOptions.Contents))
                    candidates.Add(Tuple.Create(cell.Address.RowNumber, cell.Address.ColumnNumber));
            candidates = (byColumns ? candidates.OrderBy(t => t.Item2).ThenBy(t => t.Item1) : candidates.OrderBy(t => t.Item1).ThenBy(t => t.Item2)).ToList();
            if (previous) candidates.Reverse();

            // The search starts after After (by default the range's first cell) and wraps round.
            var after = After as Range ?? Cell(Row, Column);
            Func<Tuple<int, int>, long> pos = t => byColumns ? (long)t.Item2 * 2000000 + t.Item1 : (long)t.Item1 * 20000 + t.Item2;
            long afterPos = pos(Tuple.Create(after.Row, after.Column));
            var ordered = candidates.Where(t => previous ? pos(t) < afterPos : pos(t) > afterPos)
                .Concat(candidates.Where(t => previous ? pos(t) >= afterPos : pos(t) <= afterPos));
            foreach (var t in ordered)
            {
                var cell = Xl.Cell(t.Item1, t.Item2);
                var text = formulas ? Convert.ToString(CellValues.Formula(cell)) : cell.GetFormattedString(CultureInfo.CurrentCulture);
                if (whole ? string.Equals(text, what, cmp) : text.IndexOf(what, cmp) >= 0) return Cell(t.Item1, t.Item2);
            }
            return null;
        }

        public Range FindNext(object After = null)
        {
            if (_lastFind == null) throw Errors.Com();
            var f = _lastFind;
            return Find(f[0], After, f[1], f[2], f[3], f[4], f[5]);
        }

        public Range FindPrevious(object After = null)
        {
            if (_lastFind == null) throw Errors.Com();
            var f = _lastFind;
            return Find(f[0], After, f[1], f[2], f[3], 2, f[5]);
        }

        public Range SpecialCells(object Type, object Value = null)
        {
            int type = Convert.ToInt32(Type);
            IEnumerable<IXLCell> cells;
            if (type == 11) // xlCellTypeLastCell
            {
                var used = Xl.RangeUsed(XLCellsUsedOptions.All);
                return used == null ? Cell(1, 1) : Cell(used.LastRow().RowNumber(), used.LastColumn().ColumnNumber());
            }
            var usedCells = XlCells().Where(c => !c.IsEmpty(XLCellsUsedOptions.Contents));
            switch (type)
            {
                case -4123: cells = usedCells.Where(c => c.HasFormula); break;   // xlCellTypeFormulas
                case 2: cells = usedCells.Where(c => !c.HasFormula); break;      // xlCellTypeConstants
                case 4:                                                          // xlCellTypeBlanks
                    var used = Xl.RangeUsed(XLCellsUsedOptions.Contents);
                    cells = used == null ? Enumerable.Empty<IXLCell>() : IntersectWith(Make(ToArea(used)))?.XlCells().Where(c => c.IsEmpty(XLCellsUsedOptions.Contents)) ?? Enumerable.Empty<IXLCell>();
                    break;
                case 12:                                                         // xlCellTypeVisible
                    // All the range's cells are returned here, hidden ones included, unlike Excel,
                    // which leaves out cells in hidden rows and columns.
                    return new Range(Sheet, Areas_);
                default: throw Errors.Com();
            }
            var areas = cells.Select(c => new Area(c.Address.RowNumber, c.Address.ColumnNumber, c.Address.RowNumber, c.Address.ColumnNumber)).ToList();
            if (areas.Count == 0) throw Errors.Com("No cells were found.");
            return new Range(Sheet, areas);
        }

        // Dependents and the tracer arrows: Arrows.cs.

        // ---- selection ----

        public object Select()
        {
            Sheet.SetSelection(this, Cell(Row, Column));
            return true;
        }

        public object Activate()
        {
            var sel = Sheet.SelectionRange;
            if (Sheet.Book.ActiveSheet == Sheet && Sheet.Book == Application.ActiveWorkbook && First.RowCount == 1 && First.ColumnCount == 1 && sel.IntersectWith(this) != null)
                Sheet.ActiveCellRange = this;
            else
                Select();
            return true;
        }

        /// <summary>
        /// Only returns true in this stub, unlike Excel, which scrolls the active window to show
        /// the range.
        /// </summary>
        public object Show() => true;

        // ---- calculation ----

        public object Calculate()
        {
            // Invalidates the range's formulas, then recalculates every formula on the sheet.
            // Excel calculates only the range.
            foreach (var c in XlCells().Where(c => c.HasFormula).ToList()) c.InvalidateFormula();
            Sheet.Sheet.RecalculateAllFormulas();
            return true;
        }

        public void Dirty()
        {
            foreach (var c in XlCells().Where(c => c.HasFormula).ToList()) c.InvalidateFormula();
        }

        // ---- formats ----

        public Font Font => new Font(this);
        public Interior Interior => new Interior(this);

        public Validation Validation => new Validation(this);

        public Comment Comment
        {
            get
            {
                var cell = Xl.Cell(Row, Column);
                return cell.HasComment ? new Comment(this, cell) : null;
            }
        }

        public Comment AddComment(object Text = null)
        {
            var cell = Xl.Cell(Row, Column);
            if (cell.HasComment) throw Errors.Com();
            cell.CreateComment().AddText(Text == null ? "" : Convert.ToString(Text));
            return new Comment(this, cell);
        }

        public void ClearComments()
        {
            foreach (var cell in XlCells().Where(c => c.HasComment).ToList()) cell.GetComment().Delete();
        }

        public object Borders(object Index = null) => Index == null ? (object)new Borders(this) : new Border(this, Convert.ToInt32(Index));

        public object Locked
        {
            // This getter and the alignment, width and height getters below read only the first
            // cell, row or column in this stub, unlike Excel, which gives Null when the range's
            // cells differ.
            get => FirstStyle.Protection.Locked;
            set { foreach (var s in Styles()) s.Protection.Locked = Convert.ToBoolean(value); }
        }

        public object WrapText
        {
            get => FirstStyle.Alignment.WrapText;
            set { foreach (var s in Styles()) s.Alignment.WrapText = Convert.ToBoolean(value); }
        }

        public object IndentLevel
        {
            get => FirstStyle.Alignment.Indent;
            set { foreach (var s in Styles()) s.Alignment.Indent = Convert.ToInt32(value); }
        }

        public object HorizontalAlignment
        {
            get => Formats.FromHorizontal(FirstStyle.Alignment.Horizontal);
            set { foreach (var s in Styles()) s.Alignment.Horizontal = Formats.ToHorizontal(Convert.ToInt32(value)); }
        }

        public object VerticalAlignment
        {
            get => Formats.FromVertical(FirstStyle.Alignment.Vertical);
            set { foreach (var s in Styles()) s.Alignment.Vertical = Formats.ToVertical(Convert.ToInt32(value)); }
        }

        public object ColumnWidth
        {
            get => Xl.Column(Column).Width;
            set { foreach (var a in Areas_) foreach (var c in Xl.Columns(a.C1, a.C2)) c.Width = Convert.ToDouble(value); }
        }

        public object RowHeight
        {
            get => Xl.Row(Row).Height;
            set { foreach (var a in Areas_) foreach (var r in Xl.Rows(a.R1, a.R2)) r.Height = Convert.ToDouble(value); }
        }

        public object Hidden
        {
            get => First.FullColumns && !First.FullRows ? Xl.Column(Column).IsHidden : Xl.Row(Row).IsHidden;
            set
            {
                bool hide = Convert.ToBoolean(value);
                foreach (var a in Areas_)
                {
                    if (a.FullRows) foreach (var r in Xl.Rows(a.R1, a.R2)) { if (hide) r.Hide(); else r.Unhide(); }
                    else if (a.FullColumns) foreach (var c in Xl.Columns(a.C1, a.C2)) { if (hide) c.Hide(); else c.Unhide(); }
                    else throw Errors.Com("Unable to set the Hidden property of the Range class");
                }
            }
        }

        public object OutlineLevel
        {
            get => Xl.Row(Row).OutlineLevel;
            set { foreach (var r in Xl.Rows(First.R1, First.R2)) r.OutlineLevel = Convert.ToInt32(value); }
        }

        // Position in points: a column of width w characters is about 7w + 5 pixels, a pixel 0.75 points.
        private double ColumnPoints(int c) => (Xl.Column(c).Width * 7 + 5) * 0.75;
        private double RowPoints(int r) => Xl.Row(r).Height;

        /// <summary>
        /// These are estimates from column widths in characters, and they stop after 1000 columns
        /// or 5000 rows. Excel gives exact positions and sizes in points.
        /// </summary>
        public double Left => Enumerable.Range(1, Math.Min(Column, 1000) - 1).Sum(ColumnPoints);
        public double Top => Enumerable.Range(1, Math.Min(Row, 5000) - 1).Sum(RowPoints);
        public double Width => Enumerable.Range(Column, Math.Min(First.ColumnCount, 1000)).Sum(ColumnPoints);
        public double Height => Enumerable.Range(Row, Math.Min(First.RowCount, 5000)).Sum(RowPoints);

        /// <summary>
        /// Nothing is resized in this stub, unlike Excel, which fits column widths or row heights
        /// to their contents.
        /// </summary>
        public object AutoFit() => true;

        /// <summary>
        /// Without a field, turns the sheet's AutoFilter on for this range (a single cell: its current
        /// region) or off again; with a field, filters that column of it.
        /// </summary>
        public object AutoFilter(object Field = null, object Criteria1 = null, object Operator = null, object Criteria2 = null, object VisibleDropDown = null)
        {
            var area = First.RowCount == 1 && First.ColumnCount == 1 ? CurrentRegion.First : First;
            if (Field == null)
            {
                if (Sheet.AutoFilterCore != null) Sheet.AutoFilterMode = false;
                else Sheet.AutoFilterCore = new AutoFilter(Sheet, area);
                return true;
            }
            if (Sheet.AutoFilterCore == null) Sheet.AutoFilterCore = new AutoFilter(Sheet, area);
            Sheet.AutoFilterCore.SetCriteria(Convert.ToInt32(Field), Criteria1, Operator == null ? 1 : Convert.ToInt32(Operator), Criteria2);
            return true;
        }

        /// <summary>The table holding the range's first cell, or Nothing.</summary>
        public ListObject ListObject
        {
            get
            {
                var table = Xl.Tables.FirstOrDefault(t => ToArea(t).Contains(Row, Column));
                return table == null ? null : new ListObject(Sheet, table);
            }
        }

        // ---- sort ----

        public object Sort(object Key1 = null, object Order1 = null, object Key2 = null, object Type = null, object Order2 = null, object Key3 = null,
            object Order3 = null, object Header = null, object OrderCustom = null, object MatchCase = null, object Orientation = null,
            object SortMethod = null, object DataOption1 = null, object DataOption2 = null, object DataOption3 = null)
        {
            var a = First;
            // Header of xlGuess counts as no header here, and Type, OrderCustom, MatchCase,
            // Orientation, SortMethod and the DataOption arguments are ignored. Excel guesses the
            // header row and uses those arguments.
            bool header = Header != null && Convert.ToInt32(Header) == 1; // xlYes
            var range = Xl.Range(header ? a.R1 + 1 : a.R1, a.C1, a.R2, a.C2);
            var keys = new[] { Tuple.Create(Key1, Order1), Tuple.Create(Key2, Order2), Tuple.Create(Key3, Order3) }
                .Where(k => k.Item1 != null)
                .Select(k => (k.Item1 is Range kr ? kr.Column : Sheet.Range(k.Item1).Column) - a.C1 + 1
                    + (k.Item2 != null && Convert.ToInt32(k.Item2) == 2 ? " DESC" : " ASC"));
            var spec = string.Join(", ", keys);
            if (spec.Length == 0) range.Sort(); else range.Sort(spec);
            Changed();
            return true;
        }

        // ---- enumeration ----

        public IEnumerator GetEnumerator()
        {
            foreach (var a in Areas_)
            {
                if (Mode == RangeMode.Rows) for (int r = a.R1; r <= a.R2; r++) yield return Make(new Area(r, a.C1, r, a.C2), RangeMode.Rows);
                else if (Mode == RangeMode.Columns) for (int c = a.C1; c <= a.C2; c++) yield return Make(new Area(a.R1, c, a.R2, c), RangeMode.Columns);
                else for (int r = a.R1; r <= a.R2; r++) for (int c = a.C1; c <= a.C2; c++) yield return Cell(r, c);
            }
        }

        internal static Area ToArea(IXLRangeBase r) => new Area(r.RangeAddress.FirstAddress.RowNumber, r.RangeAddress.FirstAddress.ColumnNumber,
            r.RangeAddress.LastAddress.RowNumber, r.RangeAddress.LastAddress.ColumnNumber);

        public override string ToString() => Address();
    }

    /// <summary>Stands in for Excel's Areas collection.</summary>
    public class Areas : MarshalByRefObject, IEnumerable
    {
        private readonly Range _range;
        internal Areas(Range range) { _range = range; }
        public ApplicationClass Application => _range.Application;
        public object Parent => _range;
        public int Count => _range.Areas_.Length;
        public Range this[object Index] => new Range(_range.Sheet, new[] { _range.Areas_[Convert.ToInt32(Index) - 1] });
        public IEnumerator GetEnumerator() => _range.Areas_.Select(a => new Range(_range.Sheet, new[] { a })).GetEnumerator();
    }

    public partial class Worksheet
    {
        private readonly List<WeakReference<Range>> _ranges = new List<WeakReference<Range>>();

        /// <summary>Keeps the range to move with its cells (see Range.Follow).</summary>
        internal void Track(Range range)
        {
            lock (_ranges)
            {
                if (_ranges.Count > 4096 && (_ranges.Count & 1023) == 0) _ranges.RemoveAll(r => !r.TryGetTarget(out _));
                _ranges.Add(new WeakReference<Range>(range));
            }
        }

        /// <summary>Moves the sheet's ranges after cells were deleted or inserted.</summary>
        internal void Moved(Area block, bool rows, int shift)
        {
            List<Range> live;
            lock (_ranges) live = _ranges.Select(r => r.TryGetTarget(out var range) ? range : null).Where(r => r != null).ToList();
            foreach (var range in live) range.Follow(block, rows, shift);
        }
    }
}
