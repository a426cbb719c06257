// Stands in for Excel's Names collection and Name object: workbook names and sheet names
// ("Sheet1!Total"), kept as ClosedXML defined names so that formulas calculate through them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    public class Names : MarshalByRefObject, IEnumerable
    {
        private readonly Workbook _book;
        internal Workbook Book => _book;
        private readonly Worksheet _sheet; // Nothing: the workbook's names, which list the sheets' names too

        internal Names(Workbook book, Worksheet sheet) { _book = book; _sheet = sheet; }

        public ApplicationClass Application => _book.Application;
        public object Parent => (object)_sheet ?? _book;

        private IEnumerable<NameClass> All()
        {
            var sheets = _sheet == null ? _book.SheetList : new List<Worksheet> { _sheet };
            var list = sheets.SelectMany(s => s.Sheet.DefinedNames.Select(d => new NameClass(this, d, s))).ToList();
            if (_sheet == null) list.AddRange(_book.Book.DefinedNames.Select(d => new NameClass(this, d, null)));
            // Excel lists names in alphabetical order, as text sorts (an underscore before the letters).
            return list.OrderBy(n => n.Name, StringComparer.CurrentCultureIgnoreCase);
        }

        public int Count => All().Count();

        public NameClass this[object Index, object IndexLocal = null, object RefersTo = null]
        {
            get
            {
                if (Index is string s)
                    return Find(s) ?? throw Errors.Com();
                int i = Convert.ToInt32(Index);
                var list = All().ToList();
                if (i < 1 || i > list.Count) throw new COMException("Invalid index.", unchecked((int)0x8002000B));
                return list[i - 1];
            }
        }

        internal NameClass Find(string name) =>
            All().FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
            ?? (_sheet != null ? null : All().FirstOrDefault(n => n.Scope == _book.ActiveSheet && string.Equals(n.LocalName, name, StringComparison.OrdinalIgnoreCase)))
            ?? (_sheet != null ? All().FirstOrDefault(n => string.Equals(n.LocalName, name, StringComparison.OrdinalIgnoreCase)) : null);

        public NameClass Add(object Name = null, object RefersTo = null, object Visible = null, object MacroType = null, object ShortcutKey = null,
            object Category = null, object NameLocal = null, object RefersToLocal = null, object CategoryLocal = null,
            object RefersToR1C1 = null, object RefersToR1C1Local = null)
        {
            // Only Name/NameLocal and RefersTo/RefersToLocal are read. RefersToR1C1, MacroType,
            // ShortcutKey and Category are ignored, unlike Excel, where an R1C1 reference alone
            // can define the name. Given only that, the name gets the empty text.
            var name = Convert.ToString(Name ?? NameLocal);
            var refersTo = RefersTo ?? RefersToLocal;
            var scope = _sheet;
            var bang = name.LastIndexOf('!');
            if (bang >= 0)
            {
                // "Sheet1!Total" is a name of that sheet.
                var sheetName = name.Substring(0, bang).Trim('\'');
                scope = _book.SheetList.FirstOrDefault(s => string.Equals(s.Name, sheetName, StringComparison.OrdinalIgnoreCase)) ?? throw Errors.Com();
                name = name.Substring(bang + 1);
            }
            string formula;
            if (refersTo is Range r) formula = r.Address(External: true).Replace("[" + r.Sheet.Book.Name + "]", "");
            else
            {
                formula = Convert.ToString(refersTo);
                if (formula.StartsWith("=")) formula = formula.Substring(1);
                else if (refersTo is Array values) formula = Constants.FormatArray(values);
                else if (!(refersTo is string)) formula = Convert.ToString(refersTo, System.Globalization.CultureInfo.InvariantCulture);
                else formula = "\"" + formula.Replace("\"", "\"\"") + "\"";
            }
            // Excel keeps a name that refers to nothing ("="); ClosedXML needs a formula, so the empty text stands in.
            if (formula.Trim().Length == 0) formula = "\"\"";
            var names = scope == null ? _book.Book.DefinedNames : scope.Sheet.DefinedNames;
            if (names.TryGetValue(name, out var existing)) existing.SetRefersTo(formula);
            else existing = names.Add(name, formula);
            existing.Visible = Visible == null || Convert.ToBoolean(Visible);
            _book.Saved = false;
            return new NameClass(this, existing, scope);
        }

        public IEnumerator GetEnumerator() => All().ToList().GetEnumerator();
    }

    public class NameClass : MarshalByRefObject
    {
        private readonly Names _names;
        private readonly IXLDefinedName _name;
        internal readonly Worksheet Scope;

        internal NameClass(Names names, IXLDefinedName name, Worksheet scope) { _names = names; _name = name; Scope = scope; }

        public ApplicationClass Application => _names.Application;
        public object Parent => (object)Scope ?? _names.Book;
        internal string LocalName => _name.Name;
        public string Name
        {
            get => Scope == null ? _name.Name : AddressParser.QuoteSheet(Scope.Name) + "!" + _name.Name;
            set => _name.Name = value.Contains("!") ? value.Substring(value.LastIndexOf('!') + 1) : value;
        }
        public string NameLocal { get => Name; set => Name = value; }
        public int Index => _names.Cast<NameClass>().ToList().FindIndex(n => n._name == _name) + 1;
        public bool Visible { get => _name.Visible; set => _name.Visible = value; }
        public string Comment { get => _name.Comment ?? ""; set => _name.Comment = value; }

        public string RefersTo
        {
            get => "=" + _name.RefersTo;
            set => _name.SetRefersTo(value.StartsWith("=") ? value.Substring(1) : value);
        }

        /// <summary>
        /// Gives and takes the same text as RefersTo, with no change to the user's locale. In
        /// Excel, RefersToLocal uses the local function names and list separators.
        /// </summary>
        public string RefersToLocal { get => RefersTo; set => RefersTo = value; }
        public string Value { get => RefersTo; set => RefersTo = value; }

        public Range RefersToRange => RefersToRangeOrNull() ?? throw Errors.Com();

        internal Range RefersToRangeOrNull()
        {
            var sheet = Scope ?? (_names.Parent as Worksheet) ?? (_names.Parent as Workbook)?.ActiveSheet;
            // A name that points at itself (or another name) is followed once at most.
            var text = _name.RefersTo;
            // A name whose text is exactly its own name yields null here. Any other text is handed
            // to AddressParser, which decides whether it resolves to a range.
            if (text == null || string.Equals(text.Trim('='), _name.Name, StringComparison.OrdinalIgnoreCase)) return null;
            return AddressParser.Resolve(Application, text, sheet);
        }

        public void Delete()
        {
            var names = Scope == null ? _names.Book.Book.DefinedNames : Scope.Sheet.DefinedNames;
            names.Delete(_name.Name);
            _names.Book.Saved = false;
        }

        public override string ToString() => Name;
    }
}
