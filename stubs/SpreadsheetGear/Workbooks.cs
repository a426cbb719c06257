// Stands in for SpreadsheetGear's workbook set, workbooks, worksheets and names, over ClosedXML
// workbooks kept in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ClosedXML.Excel;
using SpreadsheetGear.CustomFunctions;

namespace SpreadsheetGear
{
    public static class Factory
    {
        public static IWorkbookSet GetWorkbookSet() => new WorkbookSet();
    }

    internal sealed class WorkbookSet : IWorkbookSet
    {
        internal readonly List<Workbook> Books = new List<Workbook>();
        internal readonly Dictionary<string, Function> Functions = new Dictionary<string, Function>(StringComparer.OrdinalIgnoreCase);
        internal Workbook Active;
        private int _bookNumber;
        private readonly Workbooks _workbooks;

        internal WorkbookSet() { _workbooks = new Workbooks(this); }

        public IWorkbooks Workbooks => _workbooks;
        public IWorkbook ActiveWorkbook => Active;
        internal string NextBookName() => "Book" + (++_bookNumber).ToString(CultureInfo.InvariantCulture);

        public void Calculate()
        {
            foreach (var book in Books) book.Book.RecalculateAllFormulas();
        }

        public void Add(Function function) => Functions[function.Name] = function;
        public bool Contains(string functionName) => Functions.ContainsKey(functionName);
    }

    internal sealed class Workbooks : IWorkbooks
    {
        private readonly WorkbookSet _set;
        internal Workbooks(WorkbookSet set) { _set = set; }

        public IWorkbookSet WorkbookSet => _set;
        public int Count => _set.Books.Count;
        public IWorkbook this[int index] => _set.Books[index];
        public IWorkbook this[string name] =>
            _set.Books.FirstOrDefault(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase));

        /// <summary>A new workbook with one sheet, made active.</summary>
        public IWorkbook Add()
        {
            var xl = new XLWorkbook();
            xl.AddWorksheet("Sheet1");
            var book = new Workbook(_set, xl, _set.NextBookName());
            _set.Books.Add(book);
            _set.Active = book;
            return book;
        }

        public IWorkbook Open(string fileName) => Open(fileName, null);

        public IWorkbook Open(string fileName, string password)
        {
            // Any nonempty password throws here, unlike SpreadsheetGear, which uses the password
            // to open an encrypted workbook.
            if (!string.IsNullOrEmpty(password)) throw new NotSupportedException("Password-protected workbooks cannot be opened.");
            var full = Path.GetFullPath(fileName);
            var book = new Workbook(_set, new XLWorkbook(full), Path.GetFileName(full)) { FullName = full };
            _set.Books.Add(book);
            _set.Active = book;
            return book;
        }

        public IEnumerator GetEnumerator() => _set.Books.ToList().GetEnumerator();
    }

    internal sealed class Workbook : IWorkbook
    {
        internal readonly WorkbookSet Set;
        internal readonly XLWorkbook Book;
        private readonly Dictionary<IXLWorksheet, Worksheet> _sheets = new Dictionary<IXLWorksheet, Worksheet>();
        private string _fullName;
        private string _name;
        internal Worksheet Active;

        internal Workbook(WorkbookSet set, XLWorkbook book, string name)
        {
            Set = set;
            Book = book;
            _name = name;
        }

        internal Worksheet Wrap(IXLWorksheet sheet)
        {
            if (sheet == null) return null;
            if (!_sheets.TryGetValue(sheet, out var w)) _sheets[sheet] = w = new Worksheet(this, sheet);
            return w;
        }

        public IWorkbookSet WorkbookSet => Set;
        public string Name => _name;

        /// <summary>Setting the full name also renames the workbook to the file part of it.</summary>
        public string FullName
        {
            get => _fullName ?? _name;
            set { _fullName = value; _name = Path.GetFileName(value); }
        }

        public bool IsModified { get; set; }
        public INames Names => new Names(this, null);
        public IWorksheets Worksheets => new Worksheets(this);
        public ISheet ActiveSheet => Active ?? Wrap(Book.Worksheets.FirstOrDefault());

        public void Activate() => Set.Active = this;

        public void Close()
        {
            Set.Books.Remove(this);
            if (Set.Active == this) Set.Active = Set.Books.LastOrDefault();
            Book.Dispose();
        }

        private FileFormat _format = FileFormat.OpenXMLWorkbook;

        public void Save()
        {
            if (_fullName == null || !Path.IsPathRooted(_fullName))
                throw new InvalidOperationException("The workbook has no file yet; use SaveAs.");
            SaveAs(_fullName, _format);
        }

        public void SaveAs(string fileName, FileFormat fileFormat) => SaveAs(fileName, fileFormat, null);

        public void SaveAs(string fileName, FileFormat fileFormat, string password)
        {
            // A nonempty password makes this stub throw, while SpreadsheetGear saves the workbook
            // encrypted with that password.
            if (!string.IsNullOrEmpty(password)) throw new NotSupportedException("Workbooks cannot be saved with a password.");
            var full = Path.GetFullPath(fileName);
            switch (fileFormat)
            {
                case FileFormat.OpenXMLWorkbook:
                case FileFormat.OpenXMLWorkbookMacroEnabled:
                    Book.SaveAs(full);
                    break;
                case FileFormat.CSV:
                    WriteText(full, ",", new UTF8Encoding(false));
                    break;
                case FileFormat.UnicodeText:
                    WriteText(full, "\t", Encoding.Unicode);
                    break;
                // Every format not listed above lands here, so the Excel 97-2003 format throws,
                // whereas SpreadsheetGear can write it.
                default:
                    throw new NotSupportedException("The Excel 97-2003 format cannot be written.");
            }
            FullName = full;
            _format = fileFormat;
            IsModified = false;
        }

        /// <summary>Text formats hold the active sheet only, one line a row, as the cells show.</summary>
        private void WriteText(string path, string separator, Encoding encoding)
        {
            var sheet = (Worksheet)ActiveSheet;
            var used = sheet.Sheet.RangeUsed();
            var sb = new StringBuilder();
            if (used != null)
            {
                foreach (var row in used.Rows())
                {
                    sb.Append(string.Join(separator, row.Cells().Select(c => Quote(Shown(sheet, c), separator))));
                    sb.Append("\r\n");
                }
            }
            File.WriteAllText(path, sb.ToString(), encoding);
        }

        /// <summary>The cell as shown; a custom function's result as its value.</summary>
        private static string Shown(Worksheet sheet, IXLCell cell) =>
            cell.HasFormula && Evaluator.CallsCustomFunction(sheet, cell.FormulaA1)
                ? Convert.ToString(CellValues.Read(sheet, cell), CultureInfo.CurrentCulture)
                : cell.GetFormattedString();

        private static string Quote(string text, string separator) =>
            text.Contains(separator) || text.Contains("\"") || text.Contains("\n")
                ? "\"" + text.Replace("\"", "\"\"") + "\""
                : text;
    }

    internal sealed class Worksheets : IWorksheets
    {
        private readonly Workbook _book;
        internal Worksheets(Workbook book) { _book = book; }

        public IWorkbookSet WorkbookSet => _book.Set;
        public int Count => _book.Book.Worksheets.Count;
        public IWorksheet this[int index] => _book.Wrap(_book.Book.Worksheet(index + 1));
        public IWorksheet this[string name] =>
            _book.Book.TryGetWorksheet(name, out var sheet) ? _book.Wrap(sheet) : null;

        /// <summary>Adds a sheet after the last one, named SheetN with the first free N.</summary>
        public IWorksheet Add()
        {
            int n = Count + 1;
            while (_book.Book.TryGetWorksheet("Sheet" + n, out _)) n++;
            _book.IsModified = true;
            return _book.Wrap(_book.Book.AddWorksheet("Sheet" + n));
        }

        public IEnumerator GetEnumerator() => _book.Book.Worksheets.Select(s => _book.Wrap(s)).ToList().GetEnumerator();
    }

    internal sealed class Worksheet : IWorksheet
    {
        internal readonly Workbook Book;
        internal readonly IXLWorksheet Sheet;

        internal Worksheet(Workbook book, IXLWorksheet sheet)
        {
            Book = book;
            Sheet = sheet;
        }

        public IWorkbook Workbook => Book;
        public IWorkbookSet WorkbookSet => Book.Set;

        public string Name
        {
            get => Sheet.Name;
            set { Sheet.Name = value; Book.IsModified = true; }
        }

        public int Index => Sheet.Position - 1;

        public object EvaluateValue(string formula) => Evaluator.Evaluate(this, formula, null);

        public void Select()
        {
            Book.Active = this;
            Book.Set.Active = Book;
        }

        public void CopyBefore(ISheet sheet) => CopyTo(((Worksheet)sheet).Sheet.Position);
        public void CopyAfter(ISheet sheet) => CopyTo(((Worksheet)sheet).Sheet.Position + 1);

        private void CopyTo(int position)
        {
            int n = 2;
            while (Book.Book.TryGetWorksheet(Sheet.Name + " (" + n + ")", out _)) n++;
            var copy = Sheet.CopyTo(Sheet.Name + " (" + n + ")");
            copy.Position = position;
            Book.IsModified = true;
        }

        public bool AutoFilterMode
        {
            get => Sheet.AutoFilter.IsEnabled;
            set
            {
                if (value) throw new InvalidOperationException("An AutoFilter is made on a range.");
                if (Sheet.AutoFilter.IsEnabled) Sheet.AutoFilter.Range.SetAutoFilter(false);
            }
        }

        private Range All => new Range(this, new[] { new Area(0, 0, Area.MaxRow, Area.MaxColumn) }, RangeMode.Cells);
        public IRange Cells => All;
        public IRange Range => All;
        public INames Names => new Names(Book, this);
        public IPageSetup PageSetup => new PageSetup(Sheet.PageSetup);
        public Shapes.IShapes Shapes => new Shapes.Shapes(Sheet);

        public void Protect(string password) => Sheet.Protect(password);
        public void Unprotect(string password) => Sheet.Unprotect(password);
        public bool ProtectContents => Sheet.IsProtected;

        /// <summary>The cells in use; A1 on an empty sheet.</summary>
        public IRange UsedRange
        {
            get
            {
                var used = Sheet.RangeUsed();
                if (used == null) return new Range(this, new[] { new Area(0, 0, 0, 0) }, RangeMode.Cells);
                var a = used.RangeAddress;
                return new Range(this, new[] { new Area(a.FirstAddress.RowNumber - 1, a.FirstAddress.ColumnNumber - 1,
                    a.LastAddress.RowNumber - 1, a.LastAddress.ColumnNumber - 1) }, RangeMode.Cells);
            }
        }
    }

    /// <summary>The names of a workbook (sheet Nothing) or of one sheet.</summary>
    internal sealed class Names : INames
    {
        private readonly Workbook _book;
        private readonly Worksheet _sheet;
        internal Names(Workbook book, Worksheet sheet) { _book = book; _sheet = sheet; }

        private IXLDefinedNames List => _sheet == null ? _book.Book.DefinedNames : _sheet.Sheet.DefinedNames;
        private List<IXLDefinedName> Items => List.ToList();

        public int Count => Items.Count;
        public IName this[int index] => new DefinedName(_book, _sheet, Items[index]);
        public IEnumerator GetEnumerator() => Items.Select(n => (IName)new DefinedName(_book, _sheet, n)).ToList().GetEnumerator();
    }

    internal sealed class DefinedName : IName
    {
        private readonly Workbook _book;
        private readonly Worksheet _sheet;
        private readonly IXLDefinedName _name;
        internal DefinedName(Workbook book, Worksheet sheet, IXLDefinedName name) { _book = book; _sheet = sheet; _name = name; }

        public string Name => _name.Name;

        public string RefersTo
        {
            get => "=" + _name.RefersTo;
            set { _name.RefersTo = value.StartsWith("=") ? value.Substring(1) : value; _book.IsModified = true; }
        }

        /// <summary>The range the name refers to, or Nothing when it refers to no range.</summary>
        public IRange RefersToRange
        {
            get
            {
                var ranges = _name.Ranges.ToList();
                if (ranges.Count == 0) return null;
                var sheet = _book.Wrap(ranges[0].Worksheet);
                return new Range(sheet, ranges.Select(r => Area.Of(r.RangeAddress)).ToArray(), RangeMode.Cells);
            }
        }

        public void Delete()
        {
            _name.Delete();
            _book.IsModified = true;
        }
    }

    internal sealed class PageSetup : IPageSetup
    {
        private readonly IXLPageSetup _setup;
        internal PageSetup(IXLPageSetup setup) { _setup = setup; }

        // Excel gives margins in points, the file keeps inches.
        private static double Pt(double inches) => inches * 72;
        private static double In(double points) => points / 72;

        public bool AlignMarginsHeaderFooter { get => _setup.AlignHFWithMargins; set => _setup.AlignHFWithMargins = value; }
        public bool BlackAndWhite { get => _setup.BlackAndWhite; set => _setup.BlackAndWhite = value; }
        public bool CenterHorizontally { get => _setup.CenterHorizontally; set => _setup.CenterHorizontally = value; }
        public bool CenterVertically { get => _setup.CenterVertically; set => _setup.CenterVertically = value; }
        public bool DifferentFirstPageHeaderFooter { get => _setup.DifferentFirstPageOnHF; set => _setup.DifferentFirstPageOnHF = value; }
        public double HeaderMargin { get => Pt(_setup.Margins.Header); set => _setup.Margins.Header = In(value); }
        public double FooterMargin { get => Pt(_setup.Margins.Footer); set => _setup.Margins.Footer = In(value); }
        public double BottomMargin { get => Pt(_setup.Margins.Bottom); set => _setup.Margins.Bottom = In(value); }
        public double LeftMargin { get => Pt(_setup.Margins.Left); set => _setup.Margins.Left = In(value); }
        public double RightMargin { get => Pt(_setup.Margins.Right); set => _setup.Margins.Right = In(value); }
        public double TopMargin { get => Pt(_setup.Margins.Top); set => _setup.Margins.Top = In(value); }
        public bool PrintGridlines { get => _setup.ShowGridlines; set => _setup.ShowGridlines = value; }
        public bool PrintHeadings { get => _setup.ShowRowAndColumnHeadings; set => _setup.ShowRowAndColumnHeadings = value; }
        public string LeftHeader { get => Get(_setup.Header.Left); set => Set(_setup.Header.Left, value); }
        public string LeftFooter { get => Get(_setup.Footer.Left); set => Set(_setup.Footer.Left, value); }
        public string CenterHeader { get => Get(_setup.Header.Center); set => Set(_setup.Header.Center, value); }
        public string CenterFooter { get => Get(_setup.Footer.Center); set => Set(_setup.Footer.Center, value); }
        public string RightHeader { get => Get(_setup.Header.Right); set => Set(_setup.Header.Right, value); }
        public string RightFooter { get => Get(_setup.Footer.Right); set => Set(_setup.Footer.Right, value); }

        private static string Get(IXLHFItem item) => item.GetText(XLHFOccurrence.AllPages);

        private static void Set(IXLHFItem item, string text)
        {
            item.Clear(XLHFOccurrence.AllPages);
            if (!string.IsNullOrEmpty(text)) item.AddText(text, XLHFOccurrence.AllPages);
        }
    }
}

namespace SpreadsheetGear.Shapes
{
    /// <summary>The drawing objects of a sheet: the pictures ClosedXML keeps.</summary>
    internal sealed class Shapes : IShapes
    {
        private readonly ClosedXML.Excel.IXLWorksheet _sheet;
        internal Shapes(ClosedXML.Excel.IXLWorksheet sheet) { _sheet = sheet; }
        /// <summary>
        /// Only pictures count as shapes in this stub; SpreadsheetGear's shapes also take in
        /// charts, text boxes and other drawing objects.
        /// </summary>
        public int Count => _sheet.Pictures.Count;
        public IShape this[int index] => new Shape(System.Linq.Enumerable.ElementAt(_sheet.Pictures, index));
        public System.Collections.IEnumerator GetEnumerator() =>
            System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(_sheet.Pictures, p => (IShape)new Shape(p))).GetEnumerator();
    }

    internal sealed class Shape : IShape
    {
        private readonly ClosedXML.Excel.Drawings.IXLPicture _picture;
        internal Shape(ClosedXML.Excel.Drawings.IXLPicture picture) { _picture = picture; }
        public string Name => _picture.Name;
    }
}
