// Stands in for Microsoft Excel's Application object (ProgId "Excel.Application"): the root of the
// object model that the add-ins drive late-bound. Cells, formulas and names live in ClosedXML
// workbooks, which also do the calculation. There is no user interface: the host calls Run,
// RegisterMacro, RightClick and DoubleClick where Excel's user would act.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace Excel
{
    [ProgId("Excel.Application")]
    [ComVisible(true)]
    public class ApplicationClass : MarshalByRefObject, IConnectionPointContainer
    {
        public const int xlCalculationAutomatic = -4105;
        public const int xlCalculationManual = -4135;

        private readonly Dictionary<string, Delegate> _macros = new Dictionary<string, Delegate>(StringComparer.OrdinalIgnoreCase);
        private readonly AppEventsConnectionPoint _events;
        internal readonly List<Workbook> OpenWorkbooks = new List<Workbook>();
        internal Workbook Active;
        private int _bookCounter;
        private readonly List<Tuple<DateTime, string>> _onTime = new List<Tuple<DateTime, string>>();

        public ApplicationClass()
        {
            _events = new AppEventsConnectionPoint(this);
            Workbooks = new Workbooks(this);
            AutoCorrect = new AutoCorrect(this);
            MultiThreadedCalculation = new MultiThreadedCalculation(this);
            WorksheetFunction = new WorksheetFunction(this);
            ErrorCheckingOptions = new ErrorCheckingOptions(this);
            CommandBars = new CommandBars(this);
            Dialogs = new Dialogs(this);
        }

        public ApplicationClass Application => this;
        public object Parent => this;
        public Workbooks Workbooks { get; }
        public AutoCorrect AutoCorrect { get; }
        public MultiThreadedCalculation MultiThreadedCalculation { get; }
        public WorksheetFunction WorksheetFunction { get; }
        public ErrorCheckingOptions ErrorCheckingOptions { get; }
        public CommandBars CommandBars { get; }
        public Dialogs Dialogs { get; }
        public Windows Windows => new Windows(this, OpenWorkbooks.Select(b => b.Window).ToList());

        public Workbook ActiveWorkbook => Active;
        public Worksheet ActiveSheet => Active?.ActiveSheet;
        public Window ActiveWindow => Active?.Window;
        public Range ActiveCell => ActiveSheet?.ActiveCellRange;
        public object Selection => ActiveSheet?.SelectionRange;

        public string Name => "Microsoft Excel";
        public string Version => "16.0";
        public string Build => "0";
        public string OperatingSystem => Environment.OSVersion.ToString();
        /// <summary>
        /// Hwnd is always 0 because there is no main window; Excel gives the handle of its
        /// top-level window. Version and Build above are fixed strings, where Excel reports those
        /// of the running program.
        /// </summary>
        public int Hwnd => 0;
        public bool Ready => true;
        public int MailSystem => 0; // xlNoMailSystem
        public bool Visible { get; set; } = true;
        public string Caption { get; set; } = "Excel";
        public int Calculation { get; set; } = xlCalculationAutomatic;
        /// <summary>
        /// This is always 0 (xlDone). Excel can also report 1 (xlCalculating) or 2 (xlPending).
        /// </summary>
        public int CalculationState => 0; // xlDone
        public bool EnableEvents { get; set; } = true;
        public bool ScreenUpdating { get; set; } = true;
        public bool DisplayAlerts { get; set; } = true;
        public bool DisplayStatusBar { get; set; } = true;
        public bool EditDirectlyInCell { get; set; } = true;
        public bool Interactive { get; set; } = true;
        public int Cursor { get; set; } = -4143; // xlDefault
        public object StatusBar { get; set; } = false;
        public object CutCopyMode
        {
            // Any held range reads as 1 (xlCopy). This getter never gives 2 (xlCut), which Excel
            // reports while a cut is pending.
            get => Clipboard == null ? (object)false : 1;
            set { if (value is bool b && !b || value is int i && i == 0) Clipboard = null; }
        }
        internal Range Clipboard;

        /// <summary>The cell whose function is being calculated; the host sets it while it calls a worksheet function.</summary>
        public object Caller { get; set; }

        public bool IsCalculationManual => Calculation == xlCalculationManual;

        // ---- ranges ----

        public Range Range(object cell1, object cell2 = null)
        {
            if (cell1 is string s && cell2 == null)
            {
                var r = AddressParser.Resolve(this, s, ActiveSheet);
                if (r == null) throw Errors.Com();
                return r;
            }
            var sheet = (cell1 as Range)?.Worksheet ?? ActiveSheet;
            return sheet.Range(cell1, cell2);
        }

        public Range Cells => ActiveSheet?.Cells;
        public Range Rows => ActiveSheet?.Rows;
        public Range Columns => ActiveSheet?.Columns;

        public Range Intersect(Range Arg1, Range Arg2, object Arg3 = null, object Arg4 = null, object Arg5 = null, object Arg6 = null,
            object Arg7 = null, object Arg8 = null, object Arg9 = null, object Arg10 = null)
        {
            var list = new object[] { Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10 }.OfType<Range>();
            var result = Arg1;
            foreach (var r in list)
            {
                if (result == null) return null;
                result = result.IntersectWith(r);
            }
            return result;
        }

        public Range Union(Range Arg1, Range Arg2, object Arg3 = null, object Arg4 = null, object Arg5 = null, object Arg6 = null)
        {
            var result = Arg1;
            foreach (var r in new object[] { Arg2, Arg3, Arg4, Arg5, Arg6 }.OfType<Range>())
            {
                if (r.Worksheet != result.Worksheet) throw Errors.Com();
                result = new Range(result.Worksheet, Joined(result.Areas_.Concat(r.Areas_)));
            }
            return result;
        }

        /// <summary>
        /// The areas of a union, as Excel gives them: two areas side by side or one above the other
        /// that make a rectangle are one area.
        /// </summary>
        private static List<Area> Joined(IEnumerable<Area> areas)
        {
            var list = areas.ToList();
            for (int i = 0; i < list.Count; i++)
                for (int j = i + 1; j < list.Count; j++)
                {
                    Area a = list[i], b = list[j];
                    bool rows = a.C1 == b.C1 && a.C2 == b.C2 && b.R1 <= a.R2 + 1 && a.R1 <= b.R2 + 1;
                    bool columns = a.R1 == b.R1 && a.R2 == b.R2 && b.C1 <= a.C2 + 1 && a.C1 <= b.C2 + 1;
                    if (!rows && !columns) continue;
                    list[i] = new Area(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2));
                    list.RemoveAt(j);
                    j = i;
                }
            return list;
        }

        public object Evaluate(object Name)
        {
            var sheet = ActiveSheet;
            if (sheet == null) throw Errors.Com();
            return sheet.Evaluate(Name);
        }

        public void Calculate()
        {
            foreach (var b in OpenWorkbooks) b.Recalculate();
            RaiseEvent("AfterCalculate");
        }

        /// <summary>
        /// Both only do what Calculate does. In Excel, CalculateFull forces every formula to
        /// recalculate, and CalculateFullRebuild also rebuilds the dependency tree.
        /// </summary>
        public void CalculateFull() => Calculate();
        public void CalculateFullRebuild() => Calculate();

        public object ConvertFormula(object Formula, object FromReferenceStyle, object ToReferenceStyle = null, object ToAbsolute = null, object RelativeTo = null)
        {
            // Only A1 to A1 with a change of absolute/relative form is done.
            var text = Convert.ToString(Formula);
            // A left-out ToAbsolute becomes 1 and makes every reference absolute, whereas Excel
            // leaves the reference type unchanged when it is omitted. FromReferenceStyle,
            // ToReferenceStyle and RelativeTo are ignored.
            int abs = ToAbsolute == null ? 1 : Convert.ToInt32(ToAbsolute);
            return AddressParser.ConvertReferences(text, abs);
        }

        public object International(object Index) => Index != null && Convert.ToInt32(Index) == 3 ? (object)"," : (object)".";

        public void Goto(object Reference = null, object Scroll = null)
        {
            // Scroll is ignored, and with no Reference nothing happens. Excel instead returns to
            // the range it last selected by Goto.
            var r = Reference as Range ?? (Reference is string s ? Range(s) : null);
            r?.Select();
        }

        /// <summary>
        /// Excel's input box: a prompt the user answers. Type 8 asks for a range (the reference the
        /// user types, kept asking while it is not one); otherwise the text typed is returned.
        /// Cancel gives False.
        /// </summary>
        public object InputBox(object Prompt, object Title = null, object Default = null, object Left = null, object Top = null,
            object HelpFile = null, object HelpContextID = null, object Type = null)
        {
            // Only bit 8 changes the result. Any other Type, such as 1 for a number or 4 for a
            // boolean, gives back the typed text as a string rather than the converted value Excel
            // returns. Left, Top, HelpFile and HelpContextID are ignored.
            bool wantsRange = Type != null && !(Type is Missing) && (Convert.ToInt32(Type) & 8) != 0;
            string title = Title == null || Title is Missing ? "Input" : Convert.ToString(Title);
            string text = Default == null || Default is Missing ? "" : Convert.ToString(Default);
            using (var box = new InputBoxForm(Convert.ToString(Prompt), title, text))
            {
                if (wantsRange) box.Accept = t => AddressParser.Resolve(this, t, ActiveSheet) != null;
                if (box.ShowDialog() != System.Windows.Forms.DialogResult.OK) return false;
                return wantsRange ? (object)AddressParser.Resolve(this, box.Answer, ActiveSheet) : box.Answer;
            }
        }

        public void OnTime(object EarliestTime, object Procedure, object LatestTime = null, object Schedule = null)
        {
            // LatestTime is ignored, so a procedure runs however late RunDueProcedures reaches it,
            // whereas Excel skips one whose latest time has passed. Unscheduling a procedure that
            // is not queued does nothing here, where Excel raises an error.
            var when = Convert.ToDateTime(EarliestTime);
            var name = Convert.ToString(Procedure);
            if (Schedule != null && !Convert.ToBoolean(Schedule))
                _onTime.RemoveAll(t => t.Item1 == when && string.Equals(t.Item2, name, StringComparison.OrdinalIgnoreCase));
            else
                _onTime.Add(Tuple.Create(when, name));
        }

        /// <summary>Runs the OnTime procedures that are due (the host calls this between commands, as Excel's idle loop would).</summary>
        public int RunDueProcedures()
        {
            var due = _onTime.Where(t => t.Item1 <= DateTime.Now).OrderBy(t => t.Item1).ToList();
            foreach (var t in due) { _onTime.Remove(t); Run(t.Item2); }
            return due.Count;
        }

        // ---- macros ----

        /// <summary>The host registers each macro the add-ins expose (as ExcelDna does) so that Run finds it by name.</summary>
        public void RegisterMacro(string name, Delegate macro) => _macros[name] = macro;

        public void UnregisterMacro(string name) => _macros.Remove(name);

        public object Run(object Macro = null, object Arg1 = null, object Arg2 = null, object Arg3 = null, object Arg4 = null, object Arg5 = null,
            object Arg6 = null, object Arg7 = null, object Arg8 = null, object Arg9 = null, object Arg10 = null, object Arg11 = null,
            object Arg12 = null, object Arg13 = null, object Arg14 = null, object Arg15 = null, object Arg16 = null, object Arg17 = null,
            object Arg18 = null, object Arg19 = null, object Arg20 = null, object Arg21 = null, object Arg22 = null, object Arg23 = null,
            object Arg24 = null, object Arg25 = null, object Arg26 = null, object Arg27 = null, object Arg28 = null, object Arg29 = null,
            object Arg30 = null)
        {
            var name = Convert.ToString(Macro) ?? "";
            // "'Book1.xlsm'!Macro" or "Book1!Macro" names a macro in a workbook: only the macro part counts here.
            var bang = name.LastIndexOf('!');
            if (bang >= 0) name = name.Substring(bang + 1);
            if (!_macros.TryGetValue(name, out var macro))
                throw new COMException($"Cannot run the macro '{name}'. The macro may not be available in this workbook or all macros may be disabled.", unchecked((int)0x800A03EC));
            return Call(macro, new[] { Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15,
                Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30 });
        }

        /// <summary>A registered macro that gives a value: a worksheet function, which a cell's formula calls by name (Functions.cs).</summary>
        internal Delegate WorksheetFunctionNamed(string name) =>
            _macros.TryGetValue(name, out var macro) && macro.Method.ReturnType != typeof(void) ? macro : null;

        /// <summary>Calls a registered macro or function with the arguments given, left-out ones as their defaults.</summary>
        internal object Call(Delegate macro, object[] given)
        {
            var ps = macro.Method.GetParameters();
            var args = new object[ps.Length];
            for (int i = 0; i < ps.Length; i++)
            {
                var v = i < given.Length ? given[i] : null;
                if (v == null || v is Missing)
                    v = ps[i].HasDefaultValue ? ps[i].DefaultValue : (ps[i].ParameterType.IsValueType ? Activator.CreateInstance(ps[i].ParameterType) : null);
                else if (!ps[i].ParameterType.IsInstanceOfType(v) && v is IConvertible)
                    v = Convert.ChangeType(v, ps[i].ParameterType);
                args[i] = v;
            }
            try
            {
                return macro.DynamicInvoke(args);
            }
            catch (TargetInvocationException ex) when (ex.InnerException != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }

        // ---- user actions the host plays ----

        /// <summary>A right-click on a range: raises SheetBeforeRightClick and returns whether a handler cancelled it.</summary>
        public bool RightClick(Range target)
        {
            var args = new object[] { target.Worksheet, target, false };
            RaiseEvent("SheetBeforeRightClick", args);
            return (bool)args[2];
        }

        /// <summary>A double-click on a range: raises SheetBeforeDoubleClick and returns whether a handler cancelled it.</summary>
        public bool DoubleClick(Range target)
        {
            var args = new object[] { target.Worksheet, target, false };
            RaiseEvent("SheetBeforeDoubleClick", args);
            return (bool)args[2];
        }

        public bool Quitting { get; private set; }

        public void Quit()
        {
            Quitting = true;
            // Every open workbook is closed through Close(false) with no prompt, whatever
            // DisplayAlerts holds. Excel asks about unsaved work while alerts are on.
            foreach (var b in OpenWorkbooks.ToList()) b.Close(false);
        }

        // ---- internals ----

        internal string NextBookName() => "Book" + (++_bookCounter);

        internal void SetActive(Workbook book)
        {
            if (Active == book) return;
            var old = Active;
            Active = book;
            if (old != null && OpenWorkbooks.Contains(old))
            {
                RaiseEvent("WorkbookDeactivate", old);
                RaiseEvent("WindowDeactivate", old, old.Window);
            }
            if (book != null)
            {
                RaiseEvent("WorkbookActivate", book);
                RaiseEvent("WindowActivate", book, book.Window);
            }
        }

        internal void RaiseEvent(string name, params object[] args)
        {
            if (!EnableEvents) return;
            _events.Fire(name, args);
        }

        // ---- connection point (how Excel hands its application events to a sink) ----

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotImplementedException();

        /// <summary>
        /// Only this lookup works. EnumConnectionPoints above throws NotImplementedException, while
        /// Excel enumerates its connection points.
        /// </summary>
        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid != AppEventsConnectionPoint.AppEventsIid) throw new COMException("No such interface supported", unchecked((int)0x80040200)); // CONNECT_E_NOCONNECTION
            ppCP = _events;
        }
    }

    /// <summary>Stands in for Excel's WorksheetFunction object (the functions the add-ins call).</summary>
    public class WorksheetFunction : MarshalByRefObject
    {
        internal WorksheetFunction(ApplicationClass app) { Application = app; }
        public ApplicationClass Application { get; }

        public object Transpose(object Arg1)
        {
            if (Arg1 is Range r) Arg1 = r.Value;
            if (!(Arg1 is Array a)) return Arg1;
            if (a.Rank == 1)
            {
                var res = Array.CreateInstance(typeof(object), new[] { a.Length, 1 }, new[] { 1, 1 });
                int i = 1;
                foreach (var v in a) res.SetValue(v, i++, 1);
                return res;
            }
            // An n-by-1 array becomes a 1-by-n two-dimensional array here, whereas Excel's
            // Transpose turns a single column into a one-dimensional array.
            int r0 = a.GetLowerBound(0), c0 = a.GetLowerBound(1), rows = a.GetLength(0), cols = a.GetLength(1);
            var t = Array.CreateInstance(typeof(object), new[] { cols, rows }, new[] { 1, 1 });
            for (int i = 0; i < rows; i++)
                for (int j = 0; j < cols; j++)
                    t.SetValue(a.GetValue(r0 + i, c0 + j), j + 1, i + 1);
            return t;
        }
    }

    internal static class Errors
    {
        /// <summary>Excel's general "application-defined or object-defined error".</summary>
        public static COMException Com(string message = "Exception from HRESULT: 0x800A03EC") => new COMException(message, unchecked((int)0x800A03EC));

        /// <summary>A collection asked for an item it does not hold.</summary>
        public static COMException SubscriptOutOfRange() => new COMException("Subscript out of range", unchecked((int)0x8002000B));

        /// <summary>A collection's item by its number (1-based), or by a name that isNamed accepts.</summary>
        public static T Item<T>(IList<T> items, object index, Func<T, string, bool> isNamed) where T : class
        {
            var item = index is string name
                ? items.FirstOrDefault(i => isNamed(i, name))
                : Convert.ToInt32(index) >= 1 && Convert.ToInt32(index) <= items.Count ? items[Convert.ToInt32(index) - 1] : null;
            return item ?? throw SubscriptOutOfRange();
        }
    }
}
