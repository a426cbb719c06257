// Stands in for Excel's Worksheets collection and Worksheet object, over ClosedXML worksheets.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    public class Worksheets : MarshalByRefObject, System.Collections.IEnumerable
    {
        private readonly Workbook _book;
        private readonly List<Worksheet> _subset; // Nothing: all sheets of the workbook

        internal Worksheets(Workbook book, List<Worksheet> subset) { _book = book; _subset = subset; }

        private List<Worksheet> List => _subset ?? _book.SheetList;
        public ApplicationClass Application => _book.Application;
        public object Parent => _book;
        public int Count => List.Count;

        public object this[object Index]
        {
            get
            {
                if (Index is string[] names) return new Worksheets(_book, names.Select(n => (Worksheet)this[n]).ToList());
                return Errors.Item(List, Index, (w, s) => string.Equals(w.Name, s, StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>
        /// In this stub Type is ignored and a worksheet is always added, whereas Excel's Type
        /// argument can ask for a chart or another kind of sheet.
        /// </summary>
        public Worksheet Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            int n = Count == null ? 1 : Math.Max(1, Convert.ToInt32(Count));
            // With neither Before nor After, Excel puts the new sheet before the active one.
            var before = Before as Worksheet ?? (After == null ? _book.ActiveSheet : null);
            Worksheet sheet = null;
            for (int i = 0; i < n; i++)
            {
                sheet = _book.AddSheetCore(before, After as Worksheet);
                _book.Renumber();
                Application.RaiseEvent("WorkbookNewSheet", _book, sheet);
            }
            sheet.Activate();
            return sheet;
        }

        /// <summary>
        /// This stub activates only the first sheet and ignores Replace, unlike Excel, which
        /// selects every sheet in the collection as a group.
        /// </summary>
        public void Select(object Replace = null) => List.FirstOrDefault()?.Activate();

        public void Copy(object Before = null, object After = null)
        {
            foreach (var s in List.ToList()) s.Copy(Before, After);
        }

        /// <summary>
        /// This stub prints nothing, unlike Excel, which sends the sheets to the printer or to
        /// print preview.
        /// </summary>
        public void PrintOut(object From = null, object To = null, object Copies = null, object Preview = null, object ActivePrinter = null,
            object PrintToFile = null, object Collate = null, object PrToFileName = null) { }

        public System.Collections.IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
    }

    public partial class Worksheet : MarshalByRefObject
    {
        public const int MaxRows = 1048576;
        public const int MaxColumns = 16384;

        internal readonly Workbook Book;
        internal readonly IXLWorksheet Sheet;
        internal Range SelectionRange;
        internal Range ActiveCellRange;

        internal Worksheet(Workbook book, IXLWorksheet sheet)
        {
            Book = book;
            Sheet = sheet;
            SelectionRange = ActiveCellRange = new Range(this, new[] { new Area(1, 1, 1, 1) });
            Names = new Names(book, this);
            CodeName = "Sheet" + (++book.CodeNameCounter);
        }

        public ApplicationClass Application => Book.Application;
        public Workbook Parent => Book;
        public string Name
        {
            get => Sheet.Name;
            set { FormulaReferences.Keep(Book, null, () => Sheet.Name = value); Book.Saved = false; }
        }
        public int Index => Book.SheetList.IndexOf(this) + 1;
        public string CodeName { get; } // set when made, in order of creation, as Excel names them
        public Names Names { get; }
        public ListObjects ListObjects => new ListObjects(this);
        public object PivotTables(object Index = null) => Index == null ? (object)new PivotTables(this) : new PivotTables(this)[Index];
        public bool ProtectContents { get; private set; }
        public bool EnableCalculation { get; set; } = true;
        public double StandardHeight { get; set; } = 15;
        public double StandardWidth { get; set; } = 8.43;
        internal AutoFilter AutoFilterCore;
        public AutoFilter AutoFilter => AutoFilterCore;
        public bool FilterMode => AutoFilterCore?.FilterMode ?? false;

        /// <summary>Setting False takes the AutoFilter off and shows every row again.</summary>
        public bool AutoFilterMode
        {
            get => AutoFilterCore != null;
            set
            {
                if (value || AutoFilterCore == null) return;
                AutoFilterCore.ShowAllData();
                AutoFilterCore = null;
            }
        }

        public int Visible
        {
            get => Sheet.Visibility == XLWorksheetVisibility.Visible ? -1 : Sheet.Visibility == XLWorksheetVisibility.Hidden ? 0 : 2;
            set => Sheet.Visibility = value == -1 || value == 1 ? XLWorksheetVisibility.Visible : value == 0 ? XLWorksheetVisibility.Hidden : XLWorksheetVisibility.VeryHidden;
        }

        public Range Cells => new Range(this, new[] { new Area(1, 1, MaxRows, MaxColumns) });
        public Range Rows => new Range(this, new[] { new Area(1, 1, MaxRows, MaxColumns) }, RangeMode.Rows);
        public Range Columns => new Range(this, new[] { new Area(1, 1, MaxRows, MaxColumns) }, RangeMode.Columns);

        public Range Range(object Cell1, object Cell2 = null)
        {
            var r1 = ToRange(Cell1);
            if (Cell2 == null) return r1;
            var r2 = ToRange(Cell2);
            var a = r1.Areas_[0];
            var b = r2.Areas_[0];
            return new Range(this, new[] { new Area(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2)) });
        }

        private Range ToRange(object cell)
        {
            if (cell is Range r) return r;
            var res = AddressParser.Resolve(Application, Convert.ToString(cell), this);
            return res ?? throw Errors.Com();
        }

        public Range UsedRange
        {
            get
            {
                var used = Sheet.RangeUsed(XLCellsUsedOptions.Contents);
                if (used == null) return new Range(this, new[] { new Area(1, 1, 1, 1) });
                return new Range(this, new[] { new Area(1, 1, used.LastRow().RowNumber(), used.LastColumn().ColumnNumber()) }.Select(a =>
                    new Area(used.FirstRow().RowNumber(), used.FirstColumn().ColumnNumber(), a.R2, a.C2)));
            }
        }

        public void Activate() => Book.ActivateSheet(this);

        public void Select(object Replace = null) => Activate();

        public void Delete()
        {
            // This stub counts all sheets, hidden ones included, so it deletes the last visible
            // sheet while hidden ones remain, where Excel refuses; it also deletes without the
            // confirmation Excel asks for when DisplayAlerts is on.
            if (Book.SheetList.Count == 1) throw Errors.Com("A workbook must contain at least one visible worksheet.");
            bool wasActive = Book.ActiveSheet == this;
            Book.SheetList.Remove(this);
            Sheet.Delete();
            Book.Renumber();
            Book.Saved = false;
            if (wasActive) { Book.ActiveSheetCore = null; Book.SheetList[0].Activate(); }
        }

        public void Copy(object Before = null, object After = null)
        {
            var target = (Before as Worksheet) ?? (After as Worksheet);
            var book = target?.Book ?? Book;
            string name = Name;
            int n = 2;
            while (book.SheetList.Any(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))) name = $"{Name} ({n++})";
            // With neither Before nor After, this stub puts the copy at the end of the same
            // workbook, whereas Excel puts it in a new workbook.
            int pos = Before is Worksheet b ? book.SheetList.IndexOf(b) : After is Worksheet a ? book.SheetList.IndexOf(a) + 1 : book.SheetList.Count;
            var copy = new Worksheet(book, Sheet.CopyTo(book.Book, name, pos + 1));
            book.SheetList.Insert(pos, copy);
            book.Renumber();
            copy.Activate();
        }

        public void Calculate() => Sheet.RecalculateAllFormulas();

        public object Evaluate(object Name)
        {
            if (!(Name is string text)) return Name;
            text = text.Trim();
            var asRange = AddressParser.Resolve(Application, text.TrimStart('='), this);
            if (asRange != null) return asRange;
            // An array constant, or a name that refers to one, gives its values.
            var array = Constants.ParseArray(text) ?? Constants.ParseArray((Names.Find(text.TrimStart('=')) ?? Book.Names.Find(text.TrimStart('=')))?.RefersTo);
            if (array != null) return array;
            try
            {
                return CellValues.ToObject(Sheet.Evaluate(Functions.Rewrite(text.TrimStart('='), Book.Name), null), false);
            }
            catch (Exception)
            {
                return CellValues.ErrorCode(XLError.NameNotRecognized);
            }
        }

        /// <summary>
        /// This stub keeps only Contents and Password; Excel also applies DrawingObjects,
        /// Scenarios, UserInterfaceOnly and each Allow setting.
        /// </summary>
        public void Protect(object Password = null, object DrawingObjects = null, object Contents = null, object Scenarios = null,
            object UserInterfaceOnly = null, object AllowFormattingCells = null, object AllowFormattingColumns = null,
            object AllowFormattingRows = null, object AllowInsertingColumns = null, object AllowInsertingRows = null,
            object AllowInsertingHyperlinks = null, object AllowDeletingColumns = null, object AllowDeletingRows = null,
            object AllowSorting = null, object AllowFiltering = null, object AllowUsingPivotTables = null)
        {
            ProtectContents = Contents == null || Convert.ToBoolean(Contents);
            _password = Password as string;
        }

        private string _password;

        public void Unprotect(object Password = null)
        {
            if (!string.IsNullOrEmpty(_password) && !string.Equals(_password, Password as string)) throw Errors.Com("The password you supplied is not correct.");
            ProtectContents = false;
        }

        public void Paste(object Destination = null, object Link = null)
        {
            var source = Application.Clipboard ?? throw Errors.Com();
            var dest = Destination as Range ?? SelectionRange;
            source.Copy(dest);
        }

        public void ShowAllData()
        {
            if (!FilterMode) throw Errors.Com("ShowAllData method of Worksheet class failed");
            AutoFilterCore.ShowAllData();
        }

        internal void CheckWritable()
        {
            if (ProtectContents) throw Errors.Com("The cell or chart you're trying to change is on a protected sheet.");
        }

        internal void SetSelection(Range range, Range activeCell)
        {
            Activate();
            SelectionRange = range;
            ActiveCellRange = activeCell;
            Application.RaiseEvent("SheetSelectionChange", this, range);
        }

        public override string ToString() => Name;
    }
}
