// Stands in for Excel's AutoFilter of a worksheet: the filtered range, each column's criteria
// (Filters, Filter) and the rows hidden because they do not match.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Excel
{
    public class AutoFilter : MarshalByRefObject
    {
        private readonly Worksheet _sheet;
        internal Area Area;
        internal readonly Dictionary<int, Filter> Criteria = new Dictionary<int, Filter>();

        internal AutoFilter(Worksheet sheet, Area area) { _sheet = sheet; Area = area; }

        public ApplicationClass Application => _sheet.Application;
        public object Parent => _sheet;
        public Range Range => new Range(_sheet, new[] { Area });
        public bool FilterMode => Criteria.Values.Any(f => f.On);
        public Filters Filters => new Filters(this);

        public void ShowAllData()
        {
            Criteria.Clear();
            Apply();
        }

        internal void SetCriteria(int field, object criteria1, int op, object criteria2)
        {
            if (field < 1 || field > Area.ColumnCount) throw Errors.Com("AutoFilter method of Range class failed");
            if (criteria1 == null && criteria2 == null) Criteria.Remove(field);
            else Criteria[field] = new Filter(this, field, criteria1, op, criteria2);
            Apply();
        }

        /// <summary>Hides the data rows (below the header row) that fail any column's criteria.</summary>
        internal void Apply()
        {
            var xl = _sheet.Sheet;
            for (int r = Area.R1 + 1; r <= Area.R2; r++)
            {
                bool show = Criteria.Values.All(f => f.Matches(xl.Cell(r, Area.C1 + f.Field - 1)));
                if (show) xl.Row(r).Unhide(); else xl.Row(r).Hide();
            }
        }

        internal Filter FilterAt(int index) =>
            Criteria.TryGetValue(index, out var f) ? f : new Filter(this, index, null, 0, null);
    }

    public class Filters : MarshalByRefObject, IEnumerable
    {
        private readonly AutoFilter _filter;
        internal Filters(AutoFilter filter) { _filter = filter; }
        public ApplicationClass Application => _filter.Application;
        public object Parent => _filter;
        public int Count => _filter.Area.ColumnCount;
        public Filter this[object Index] => _filter.FilterAt(Convert.ToInt32(Index));
        public IEnumerator GetEnumerator() => Enumerable.Range(1, Count).Select(_filter.FilterAt).ToList().GetEnumerator();
    }

    public class Filter : MarshalByRefObject
    {
        private readonly AutoFilter _filter;
        internal readonly int Field;
        internal Filter(AutoFilter filter, int field, object criteria1, int op, object criteria2)
        {
            _filter = filter; Field = field; _criteria1 = criteria1; Operator = op; _criteria2 = criteria2;
        }

        private readonly object _criteria1, _criteria2;
        public ApplicationClass Application => _filter.Application;
        public object Parent => _filter;
        public bool On => _criteria1 != null || _criteria2 != null;
        // As in Excel, reading criteria of a column with none fails.
        public object Criteria1 => _criteria1 ?? throw Errors.Com();
        public object Criteria2 => _criteria2 ?? throw Errors.Com();
        public int Operator { get; }

        internal bool Matches(ClosedXML.Excel.IXLCell cell)
        {
            var text = cell.GetFormattedString(CultureInfo.CurrentCulture);
            if (_criteria1 is Array values) return values.Cast<object>().Any(v => Test(Convert.ToString(v), cell, text)); // xlFilterValues
            bool first = _criteria1 == null || Test(Convert.ToString(_criteria1), cell, text);
            if (_criteria2 == null) return first;
            bool second = Test(Convert.ToString(_criteria2), cell, text);
            return Operator == 2 ? first || second : first && second; // xlOr, otherwise xlAnd
        }

        private static bool Test(string criteria, ClosedXML.Excel.IXLCell cell, string text)
        {
            var m = Regex.Match(criteria ?? "", @"^(<>|>=|<=|=|>|<)?(.*)$");
            string op = m.Groups[1].Value, operand = m.Groups[2].Value;
            if (op == ">" || op == "<" || op == ">=" || op == "<=")
            {
                if (!cell.Value.IsNumber || !double.TryParse(operand, NumberStyles.Float, CultureInfo.CurrentCulture, out var n)) return false;
                double v = cell.Value.GetNumber();
                return op == ">" ? v > n : op == "<" ? v < n : op == ">=" ? v >= n : v <= n;
            }
            var pattern = "^" + Regex.Escape(operand).Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
            bool equal = operand.Length == 0 ? text.Length == 0 : Regex.IsMatch(text, pattern, RegexOptions.IgnoreCase);
            return op == "<>" ? !equal : equal;
        }
    }
}
