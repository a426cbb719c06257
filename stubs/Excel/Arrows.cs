// Stands in for Excel's tracing of formula references: Range.Dependents and the tracer arrows
// (ShowDependents, ShowPrecedents, NavigateArrow), worked out from the formulas the workbook
// holds, as Excel keeps them; and how Excel keeps formulas' references when cells are cut and
// pasted (the references to the cut cells follow them), and when cells are inserted or deleted or
// a sheet is renamed (ClosedXML writes the formulas of other sheets anew, "C3:C3" as "C3").
// The references of a formula are read with ClosedXML's formula parser.
using System;
using System.Collections.Generic;
using System.Linq;
using ClosedXML.Excel;
using ClosedXML.Parser;

namespace Excel
{
    /// <summary>A reference in a formula's text (the text without "=").</summary>
    internal sealed class FormulaReference
    {
        public int Start, Length;   // the whole reference, sheet included
        public int PrefixLength;    // "Sheet1!" or "'My Sheet'!", 0 without a sheet
        public string Sheet;        // unescaped; Nothing: the formula's own sheet
        public bool IsName;         // Sheet1!Name: only its sheet is kept
        public RowCol First, Second;
        public bool TwoCorners;     // written as "C3:C3", not "C3"
        public Area Area;
    }

    /// <summary>A formula cell of a workbook with the references its formula makes.</summary>
    internal sealed class FormulaCell
    {
        public Worksheet Sheet;
        public int Row, Column;
        public string Text;
        public List<FormulaReference> References;

        /// <summary>The sheet a reference points at (Nothing: another workbook, or no such sheet).</summary>
        public Worksheet SheetOf(FormulaReference r) =>
            r.Sheet == null ? Sheet : Sheet.Book.SheetList.FirstOrDefault(s => string.Equals(s.Name, r.Sheet, StringComparison.OrdinalIgnoreCase));

        public bool RefersTo(Worksheet sheet, IEnumerable<Area> areas) =>
            References.Any(r => !r.IsName && SheetOf(r) == sheet && areas.Any(a => FormulaReferences.Overlap(r.Area, a)));
    }

    internal static class FormulaReferences
    {
        private sealed class Collector : CopyVisitor
        {
            public readonly List<FormulaReference> Found = new List<FormulaReference>();

            private void Add(ModContext ctx, SymbolRange range, string sheet, ReferenceArea? area)
            {
                var text = ctx.Formula.Substring(range.Start, range.Length);
                var found = new FormulaReference
                {
                    Start = range.Start, Length = range.Length, Sheet = sheet, IsName = area == null,
                    PrefixLength = sheet == null ? 0 : text.LastIndexOf('!') + 1,
                };
                if (area is ReferenceArea a)
                {
                    found.First = a.First;
                    found.Second = a.Second;
                    found.TwoCorners = text.IndexOf(':', found.PrefixLength) >= 0;
                    int r1 = a.First.IsColumn ? 1 : a.First.RowValue, r2 = a.Second.IsColumn ? Worksheet.MaxRows : a.Second.RowValue;
                    int c1 = a.First.IsRow ? 1 : a.First.ColumnValue, c2 = a.Second.IsRow ? Worksheet.MaxColumns : a.Second.ColumnValue;
                    found.Area = new Area(Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
                }
                Found.Add(found);
            }

            public override TransformedSymbol Reference(ModContext ctx, SymbolRange range, ReferenceArea reference)
            {
                Add(ctx, range, null, reference);
                return base.Reference(ctx, range, reference);
            }

            public override TransformedSymbol SheetReference(ModContext ctx, SymbolRange range, string sheet, ReferenceArea reference)
            {
                Add(ctx, range, sheet, reference);
                return base.SheetReference(ctx, range, sheet, reference);
            }

            public override TransformedSymbol SheetName(ModContext ctx, SymbolRange range, string sheet, string name)
            {
                Add(ctx, range, sheet, null);
                return base.SheetName(ctx, range, sheet, name);
            }
        }

        private static readonly Dictionary<string, List<FormulaReference>> Parsed = new Dictionary<string, List<FormulaReference>>();

        /// <summary>The references of a formula (A1 text without "="), in the order they are written.</summary>
        public static List<FormulaReference> Of(string formula)
        {
            lock (Parsed)
            {
                if (Parsed.TryGetValue(formula, out var known)) return known;
                var collector = new Collector();
                try { FormulaConverter.ModifyA1(formula, 1, 1, collector); }
                catch (Exception) { collector.Found.Clear(); } // a formula the parser cannot read refers to nothing it knows
                if (Parsed.Count > 20000) Parsed.Clear();
                return Parsed[formula] = collector.Found;
            }
        }

        /// <summary>The formula cells of a workbook, sheet by sheet, row by row.</summary>
        public static List<FormulaCell> Cells(Workbook book) =>
            book.SheetList.ToList().SelectMany(sheet => sheet.Sheet.CellsUsed(XLCellsUsedOptions.Contents, c => c.HasFormula)
                .OrderBy(c => c.Address.RowNumber).ThenBy(c => c.Address.ColumnNumber)
                .Select(c =>
                {
                    var text = Functions.GetFormula(c);
                    return new FormulaCell { Sheet = sheet, Row = c.Address.RowNumber, Column = c.Address.ColumnNumber, Text = text, References = Of(text) };
                })).ToList();

        public static bool Overlap(Area a, Area b) => a.R1 <= b.R2 && b.R1 <= a.R2 && a.C1 <= b.C2 && b.C1 <= a.C2;

        private static bool Inside(Area a, Area b) => a.R1 >= b.R1 && a.R2 <= b.R2 && a.C1 >= b.C1 && a.C2 <= b.C2;

        /// <summary>The formula with some of its references written anew (Nothing: as it stands).</summary>
        private static string Rewrite(FormulaCell f, Func<FormulaReference, string> rewrite)
        {
            var text = f.Text;
            var withs = f.References.Select(r => Tuple.Create(r, rewrite(r))).ToList();
            foreach (var w in withs.Where(w => w.Item2 != null).OrderByDescending(w => w.Item1.Start))
                text = text.Substring(0, w.Item1.Start) + w.Item2 + text.Substring(w.Item1.Start + w.Item1.Length);
            return text;
        }

        private static string Corner(RowCol rc, int dr, int dc) =>
            (rc.ColumnType == ReferenceAxisType.Absolute ? "$" : "") + AddressParser.ColumnLetters(rc.ColumnValue + dc) +
            (rc.RowType == ReferenceAxisType.Absolute ? "$" : "") + (rc.RowValue + dr);

        /// <summary>
        /// Cuts source to dest (move: the copy and the clear), as Excel does: a reference to cells
        /// that all were cut points at where they went, in any formula of the workbook, and the cut
        /// formulas keep pointing at the cells they pointed at (the copy moved them along).
        /// </summary>
        public static void Cut(Range source, Range dest, Action move)
        {
            var from = source.Areas_[0];
            int dr = dest.Row - from.R1, dc = dest.Column - from.C1;
            var to = new Area(from.R1 + dr, from.C1 + dc, from.R2 + dr, from.C2 + dc);
            var rewrites = new List<Tuple<Worksheet, int, int, string>>();
            foreach (var f in Cells(source.Sheet.Book))
            {
                bool cut = f.Sheet == source.Sheet && from.Contains(f.Row, f.Column);
                var text = Rewrite(f, r =>
                {
                    if (r.IsName || r.First.IsRow || r.First.IsColumn || f.SheetOf(r) != source.Sheet || !Inside(r.Area, from)) return null;
                    var onSheet = cut ? dest.Sheet : f.Sheet;
                    var prefix = dest.Sheet == source.Sheet ? f.Text.Substring(r.Start, r.PrefixLength)
                        : dest.Sheet == onSheet ? "" : AddressParser.QuoteSheet(dest.Sheet.Name) + "!";
                    return prefix + Corner(r.First, dr, dc) + (r.TwoCorners ? ":" + Corner(r.Second, dr, dc) : "");
                });
                if (cut) rewrites.Add(Tuple.Create(dest.Sheet, f.Row + dr, f.Column + dc, text));
                else if (text != f.Text && !(f.Sheet == dest.Sheet && to.Contains(f.Row, f.Column))) rewrites.Add(Tuple.Create(f.Sheet, f.Row, f.Column, text));
            }
            move();
            foreach (var w in rewrites) CellValues.WriteFormula(w.Item1.Sheet.Cell(w.Item2, w.Item3), "=" + w.Item4);
        }

        /// <summary>
        /// Runs what ClosedXML does to cells or sheets (insert, delete, rename) and keeps the form of
        /// the references it writes anew in formulas of other sheets (of every sheet on a rename):
        /// a reference written with two corners keeps them ("C3:C3", not "C3"), as in Excel.
        /// </summary>
        public static void Keep(Workbook book, Worksheet moving, Action change)
        {
            var before = Cells(book).Where(f => f.Sheet != moving).ToList();
            change();
            foreach (var f in before)
            {
                var cell = f.Sheet.Sheet.Cell(f.Row, f.Column);
                if (!cell.HasFormula) continue;
                var now = new FormulaCell { Sheet = f.Sheet, Text = Functions.GetFormula(cell) };
                if (now.Text == f.Text) continue;
                now.References = Of(now.Text);
                if (now.References.Count != f.References.Count) continue;
                int i = 0;
                var text = Rewrite(now, r =>
                {
                    var was = f.References[i++];
                    if (r.IsName || !was.TwoCorners || r.TwoCorners) return null;
                    var area = now.Text.Substring(r.Start + r.PrefixLength, r.Length - r.PrefixLength);
                    return now.Text.Substring(r.Start, r.PrefixLength) + area + ":" + area;
                });
                if (text != now.Text) Functions.SetFormula(cell, text);
            }
        }
    }

    public partial class Range
    {
        /// <summary>
        /// The cells of the range's sheet whose formulas refer to the range, directly or through
        /// other such cells (Excel's Dependents stays on the range's sheet).
        /// </summary>
        public Range Dependents
        {
            get
            {
                var formulas = FormulaReferences.Cells(Sheet.Book).Where(f => f.Sheet == Sheet).ToList();
                var found = new List<FormulaCell>();
                IEnumerable<Area> reached = Areas_;
                while (true)
                {
                    var next = formulas.Where(f => !found.Contains(f) && f.RefersTo(Sheet, reached)).ToList();
                    if (next.Count == 0) break;
                    found.AddRange(next);
                    reached = next.Select(f => new Area(f.Row, f.Column, f.Row, f.Column)).ToList();
                }
                if (found.Count == 0) throw Errors.Com("No cells were found.");
                return new Range(Sheet, found.OrderBy(f => f.Row).ThenBy(f => f.Column).Select(f => new Area(f.Row, f.Column, f.Row, f.Column)));
            }
        }

        // Excel draws the arrows; here they are worked out when followed, so showing or removing
        // them changes nothing.
        public object ShowDependents(object Remove = null) => true;
        public object ShowPrecedents(object Remove = null) => true;

        /// <summary>
        /// The tracer arrows of the range, each with its links (the cells it leads to). Toward the
        /// dependents: first one arrow to the other sheets, linking the cells there whose formulas
        /// refer to the range, then one arrow to each such cell of the range's sheet. Toward the
        /// precedents: one arrow from each reference the range's formulas make to their own sheet,
        /// in the order they are written, and one arrow, where the first reference to another sheet
        /// stands, linking the references to other sheets.
        /// </summary>
        private List<List<Range>> Arrows(bool towardPrecedent)
        {
            var arrows = new List<List<Range>>();
            if (towardPrecedent)
            {
                List<Range> external = null;
                var mine = FormulaReferences.Cells(Sheet.Book).Where(f => f.Sheet == Sheet && Areas_.Any(a => a.Contains(f.Row, f.Column)));
                foreach (var f in mine)
                    foreach (var r in f.References.Where(r => !r.IsName))
                    {
                        var sheet = f.SheetOf(r);
                        if (sheet == null) continue;
                        var target = new Range(sheet, new[] { r.Area });
                        Func<Range, bool> same = t => t.Sheet == sheet && t.Areas_[0].Equals(r.Area);
                        if (sheet == Sheet)
                        {
                            if (!arrows.Any(a => a != external && same(a[0]))) arrows.Add(new List<Range> { target });
                        }
                        else
                        {
                            if (external == null) arrows.Add(external = new List<Range>());
                            if (!external.Any(same)) external.Add(target);
                        }
                    }
            }
            else
            {
                var dependents = FormulaReferences.Cells(Sheet.Book).Where(f => f.RefersTo(Sheet, Areas_)).ToList();
                Func<FormulaCell, Range> cell = f => new Range(f.Sheet, new[] { new Area(f.Row, f.Column, f.Row, f.Column) });
                var external = dependents.Where(f => f.Sheet != Sheet).Select(cell).ToList();
                if (external.Count > 0) arrows.Add(external);
                arrows.AddRange(dependents.Where(f => f.Sheet == Sheet).Select(f => new List<Range> { cell(f) }));
            }
            return arrows;
        }

        /// <summary>
        /// Follows a tracer arrow (numbered from 1; the link, from 1, picks a cell of an arrow to
        /// other sheets): selects its cells and gives them. Past the last arrow or link it fails.
        /// </summary>
        public Range NavigateArrow(object TowardPrecedent = null, object ArrowNumber = null, object LinkNumber = null)
        {
            Func<object, int> number = n => n == null || n is System.Reflection.Missing ? 1 : Convert.ToInt32(n);
            bool toward = TowardPrecedent != null && !(TowardPrecedent is System.Reflection.Missing) && Convert.ToBoolean(TowardPrecedent);
            int arrow = number(ArrowNumber), link = number(LinkNumber);
            var arrows = Arrows(toward);
            if (arrow < 1 || arrow > arrows.Count || link < 1 || link > arrows[arrow - 1].Count)
                throw Errors.Com("NavigateArrow method of Range class failed");
            var target = arrows[arrow - 1][link - 1];
            target.Select();
            return target;
        }
    }
}
