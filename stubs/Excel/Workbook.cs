// Stands in for Excel's Workbooks collection, Workbook, Windows and Window objects. A workbook's
// sheets, cells and names are kept in a ClosedXML workbook, which also opens and saves .xlsx files.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    public class Workbooks : MarshalByRefObject, System.Collections.IEnumerable
    {
        private readonly ApplicationClass _app;
        internal Workbooks(ApplicationClass app) { _app = app; }

        public ApplicationClass Application => _app;
        public object Parent => _app;
        public int Count => _app.OpenWorkbooks.Count;

        public Workbook this[object Index]
        {
          get
          {
            return Errors.Item(_app.OpenWorkbooks, Index, (w, s) => string.Equals(w.Name, s, StringComparison.OrdinalIgnoreCase)
                || string.Equals(Path.GetFileNameWithoutExtension(w.Name), s, StringComparison.OrdinalIgnoreCase));
          }
        }

        /// <summary>
        /// The Template argument is ignored here and no event is raised, whereas Excel bases the
        /// new workbook on the given template or sheet type and raises NewWorkbook.
        /// </summary>
        public Workbook Add(object Template = null)
        {
            var book = new Workbook(_app, new XLWorkbook(), _app.NextBookName(), null);
            book.AddSheetCore(null, null);
            Open(book);
            return book;
        }

        public Workbook Open(object Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null,
            object WriteResPassword = null, object IgnoreReadOnlyRecommended = null, object Origin = null, object Delimiter = null,
            object Editable = null, object Notify = null, object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            var full = Path.GetFullPath(Convert.ToString(Filename));
            var already = _app.OpenWorkbooks.FirstOrDefault(w => w.FullName == full);
            if (already != null) { already.Activate(); return already; }
            if (!File.Exists(full)) throw Errors.Com($"Sorry, we couldn't find {full}. Is it possible it was moved, renamed or deleted?");
            var book = new Workbook(_app, new XLWorkbook(full), Path.GetFileName(full), full)
            {
                ReadOnly = ReadOnly != null && Convert.ToBoolean(ReadOnly)
            };
            Open(book);
            _app.RaiseEvent("WorkbookOpen", book);
            return book;
        }

        private void Open(Workbook book)
        {
            _app.OpenWorkbooks.Add(book);
            _app.SetActive(book);
        }

        public System.Collections.IEnumerator GetEnumerator() => _app.OpenWorkbooks.ToList().GetEnumerator();
    }

    public partial class Workbook : MarshalByRefObject
    {
        private readonly ApplicationClass _app;
        internal readonly XLWorkbook Book;
        internal readonly List<Worksheet> SheetList = new List<Worksheet>();
        internal Worksheet ActiveSheetCore;
        internal int CodeNameCounter;
        private string _fullName;
        private static readonly ConditionalWeakTable<XLWorkbook, Workbook> Of = new ConditionalWeakTable<XLWorkbook, Workbook>();

        internal Workbook(ApplicationClass app, XLWorkbook book, string name, string fullName)
        {
            _app = app;
            Book = book;
            Of.Add(book, this);
            Name = name;
            _fullName = fullName;
            Window = new Window(app, this);
            foreach (var ws in book.Worksheets) SheetList.Add(new Worksheet(this, ws));
            ActiveSheetCore = SheetList.FirstOrDefault();
            Names = new Names(this, null);
            Saved = true;
        }

        public ApplicationClass Application => _app;
        public object Parent => _app;
        public string Name { get; private set; }
        internal static string NameOf(IXLWorkbook book) => Of.TryGetValue((XLWorkbook)book, out var b) ? b.Name : null;
        public string FullName => _fullName ?? Name;
        public string Path => _fullName == null ? "" : System.IO.Path.GetDirectoryName(_fullName);
        public Names Names { get; }
        public Worksheets Worksheets => new Worksheets(this, null);
        public Worksheets Sheets => Worksheets;
        public Window Window { get; }
        /// <summary>
        /// This stub always has one window per workbook, while Excel can hold several windows for
        /// one workbook.
        /// </summary>
        public Windows Windows => new Windows(_app, new List<Window> { Window });
        public Connections Connections => new Connections(this);
        public Worksheet ActiveSheet => ActiveSheetCore;
        public bool Saved { get; set; }
        public bool ReadOnly { get; internal set; }
        public bool Final { get; set; }
        public bool AutoSaveOn { get; set; }
        public bool MultiUserEditing => false;
        public bool ProtectStructure { get; private set; }
        public bool ProtectWindows { get; private set; }
        public bool ShowPivotTableFieldList { get; set; } = true;
        public int DisplayDrawingObjects { get; set; } = -4104; // xlDisplayShapes
        public int FileFormat => _fullName != null && _fullName.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase) ? 52 : 51;
        /// <summary>
        /// The code name is fixed here, while in Excel it is the workbook's VBA code name, which
        /// can be changed.
        /// </summary>
        public string CodeName => "ThisWorkbook";
        public object LinkSources(object Type = null) => null; // no links to other workbooks

        public void Activate() => _app.SetActive(this);

        /// <summary>
        /// Password is ignored in this stub, so Unprotect clears protection with any password,
        /// unlike Excel, which raises an error when the password is wrong.
        /// </summary>
        public void Protect(object Password = null, object Structure = null, object Windows = null)
        {
            ProtectStructure = Structure == null || Convert.ToBoolean(Structure);
            ProtectWindows = Windows != null && Convert.ToBoolean(Windows);
        }

        public void Unprotect(object Password = null) { ProtectStructure = false; ProtectWindows = false; }

        /// <summary>
        /// When SaveChanges is omitted, this stub closes without saving, while Excel asks the user
        /// whether to save changes.
        /// </summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            var args = new object[] { this, false };
            _app.RaiseEvent("WorkbookBeforeClose", args);
            if ((bool)args[1]) return;
            if (SaveChanges != null && Convert.ToBoolean(SaveChanges))
            {
                if (Filename is string f && f.Length > 0) SaveAs(f); else Save();
            }
            _app.OpenWorkbooks.Remove(this);
            if (_app.Active == this)
            {
                _app.Active = null;
                _app.SetActive(_app.OpenWorkbooks.LastOrDefault());
            }
        }

        public void Save()
        {
            if (_fullName == null) { SaveAs(System.IO.Path.Combine(Environment.CurrentDirectory, Name + ".xlsx")); return; }
            if (!BeforeSave(false)) return;
            Book.SaveAs(_fullName);
            Saved = true;
        }

        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, object AccessMode = null, object ConflictResolution = null,
            object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null)
        {
            if (!BeforeSave(true)) return;
            var full = System.IO.Path.GetFullPath(Convert.ToString(Filename));
            Book.SaveAs(full);
            _fullName = full;
            Name = System.IO.Path.GetFileName(full);
            Saved = true;
        }

        private bool BeforeSave(bool saveAsUI)
        {
            var args = new object[] { this, saveAsUI, false };
            _app.RaiseEvent("WorkbookBeforeSave", args);
            return !(bool)args[2];
        }

        /// <summary>
        /// Here only formulas are recalculated, whereas Excel's RefreshAll also refreshes external
        /// data ranges and pivot tables.
        /// </summary>
        public void RefreshAll() => Recalculate();

        internal void Recalculate()
        {
            foreach (var s in SheetList.Where(s => s.EnableCalculation)) s.Sheet.RecalculateAllFormulas();
        }

        internal Worksheet AddSheetCore(Worksheet before, Worksheet after)
        {
            int n = SheetList.Count + 1;
            string name;
            do name = "Sheet" + n++; while (SheetList.Any(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)));
            int pos = before != null ? SheetList.IndexOf(before) : after != null ? SheetList.IndexOf(after) + 1 : SheetList.Count;
            var xl = Book.Worksheets.Add(name, pos + 1);
            var sheet = new Worksheet(this, xl);
            SheetList.Insert(pos, sheet);
            if (ActiveSheetCore == null) ActiveSheetCore = sheet;
            Saved = false;
            return sheet;
        }

        internal void ActivateSheet(Worksheet sheet)
        {
            if (_app.Active != this) Activate();
            if (ActiveSheetCore == sheet) return;
            var old = ActiveSheetCore;
            ActiveSheetCore = sheet;
            if (old != null) _app.RaiseEvent("SheetDeactivate", old);
            _app.RaiseEvent("SheetActivate", sheet);
        }

        internal void Renumber()
        {
            for (int i = 0; i < SheetList.Count; i++) SheetList[i].Sheet.Position = i + 1;
        }

        public override string ToString() => Name;
    }

    public class Windows : MarshalByRefObject, System.Collections.IEnumerable
    {
        private readonly List<Window> _windows;
        internal Windows(ApplicationClass app, List<Window> windows) { Application = app; _windows = windows; }
        public ApplicationClass Application { get; }
        public object Parent => Application;
        public int Count => _windows.Count;
        public Window this[object Index]
        {
          get
          {
            return Errors.Item(_windows, Index, (w, s) => string.Equals(w.Caption, s, StringComparison.OrdinalIgnoreCase));
          }
        }

        public System.Collections.IEnumerator GetEnumerator() => _windows.GetEnumerator();
    }

    public class Window : MarshalByRefObject
    {
        private readonly Workbook _book;
        internal Window(ApplicationClass app, Workbook book) { Application = app; _book = book; }
        public ApplicationClass Application { get; }
        public object Parent => _book;
        public string Caption => _book.Name;
        /// <summary>
        /// This stub always gives 0, while Excel gives the real window handle.
        /// </summary>
        public int Hwnd => 0;
        public bool FreezePanes { get; set; }
        public bool DisplayFormulas { get; set; }
        public bool DisplayGridlines { get; set; } = true;
        public bool DisplayHeadings { get; set; } = true;
        public double Height { get; set; } = 600;
        public double Width { get; set; } = 800;
        public double Left { get; set; }
        public double Top { get; set; }
        public string OnWindow { get; set; }
        public int WindowState { get; set; } = -4137; // xlMaximized
        public int ScrollRow { get; set; } = 1;
        public int ScrollColumn { get; set; } = 1;
        public int Zoom { get; set; } = 100;
        public bool Visible { get; set; } = true;
        public object Selection => _book.ActiveSheet?.SelectionRange;
        public Range ActiveCell => _book.ActiveSheet?.ActiveCellRange;
        public Worksheet ActiveSheet => _book.ActiveSheet;

        /// <summary>About 40 rows by 15 columns are in view from the scroll position.</summary>
        public Range VisibleRange => new Range(_book.ActiveSheet, new[] { new Area(ScrollRow, ScrollColumn, ScrollRow + 39, ScrollColumn + 14) });

        /// <summary>
        /// Only the active sheet counts as selected here, while Excel returns every sheet selected
        /// in the window.
        /// </summary>
        public Worksheets SelectedSheets => new Worksheets(_book, new List<Worksheet> { _book.ActiveSheet });

        public void Activate() => _book.Activate();

        /// <summary>
        /// This stub returns the same window, while Excel opens and returns a new window onto the
        /// workbook.
        /// </summary>
        public Window NewWindow() => this; // one window per workbook here
    }

    /// <summary>
    /// Stands in for a workbook's data connections: those of its external pivot caches (the
    /// stand-in's workbooks take no other external data).
    /// </summary>
    public class Connections : MarshalByRefObject, System.Collections.IEnumerable
    {
        private readonly List<object> _connections = new List<object>();
        internal Connections(Workbook book)
        {
            Parent = book;
            _connections.AddRange(book.PivotCacheList.Select(c => c.WorkbookConnection).Where(c => c != null));
        }
        public ApplicationClass Application => Parent.Application;
        public Workbook Parent { get; }
        public int Count => _connections.Count;

        public object this[object Index]
        {
            get
            {
                if (Index is string s || !(Index is IConvertible)) throw Errors.SubscriptOutOfRange();
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > Count) throw Errors.SubscriptOutOfRange();
                return _connections[i - 1];
            }
        }

        public System.Collections.IEnumerator GetEnumerator() => _connections.GetEnumerator();
    }
}
