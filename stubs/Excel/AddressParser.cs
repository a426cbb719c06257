// Stands in for Excel's reading and writing of A1 references: "A1", "$A$1:$B$2", "A:C", "1:3",
// "Sheet1!A1", "'My Sheet'!A1", "[Book1]Sheet1!A1", lists joined by commas, and defined names.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Excel
{
    internal static class AddressParser
    {
        private static readonly Regex CellRef = new Regex(@"^\$?([A-Za-z]{1,3})\$?(\d{1,7})$");
        private static readonly Regex ColRef = new Regex(@"^\$?([A-Za-z]{1,3})$");
        private static readonly Regex RowRef = new Regex(@"^\$?(\d{1,7})$");

        public static int ColumnNumber(string letters)
        {
            int n = 0;
            foreach (var ch in letters.ToUpperInvariant()) n = n * 26 + (ch - 'A' + 1);
            return n;
        }

        public static string ColumnLetters(int n)
        {
            var sb = new StringBuilder();
            while (n > 0) { int m = (n - 1) % 26; sb.Insert(0, (char)('A' + m)); n = (n - 1) / 26; }
            return sb.ToString();
        }

        public static string QuoteSheet(string name) =>
            Regex.IsMatch(name, @"^[A-Za-z_][A-Za-z0-9_.]*$") && !CellRef.IsMatch(name) ? name : "'" + name.Replace("'", "''") + "'";

        public static string Format(Area a, bool rowAbs, bool colAbs, bool r1c1)
        {
            string rp = rowAbs ? "$" : "", cp = colAbs ? "$" : "";
            // In R1C1 style this stub writes every reference in absolute form, such as R2C3,
            // whatever rowAbs and colAbs say; Excel writes a relative row or column with brackets,
            // such as R[1]C[-2].
            if (r1c1)
            {
                string one(int r, int c) => "R" + r + "C" + c;
                if (a.FullRows) return a.R1 == a.R2 ? "R" + a.R1 : "R" + a.R1 + ":R" + a.R2;
                if (a.FullColumns) return a.C1 == a.C2 ? "C" + a.C1 : "C" + a.C1 + ":C" + a.C2;
                return a.RowCount == 1 && a.ColumnCount == 1 ? one(a.R1, a.C1) : one(a.R1, a.C1) + ":" + one(a.R2, a.C2);
            }
            if (a.FullRows && !a.FullColumns) return rp + a.R1 + ":" + rp + a.R2;
            if (a.FullColumns && !a.FullRows) return cp + ColumnLetters(a.C1) + ":" + cp + ColumnLetters(a.C2);
            string cell(int r, int c) => cp + ColumnLetters(c) + rp + r;
            return a.RowCount == 1 && a.ColumnCount == 1 ? cell(a.R1, a.C1) : cell(a.R1, a.C1) + ":" + cell(a.R2, a.C2);
        }

        /// <summary>The range a reference or a defined name points at, or Nothing when the text is neither.</summary>
        public static Range Resolve(ApplicationClass app, string text, Worksheet defaultSheet)
        {
            if (string.IsNullOrWhiteSpace(text)) return null;
            text = text.Trim();
            if (text.StartsWith("=")) text = text.Substring(1).Trim();
            Worksheet sheet = null;
            var areas = new List<Area>();
            // Only commas split the text here. Excel's space operator for the intersection of two
            // ranges, as in "A1:C5 B2:D3", is not parsed, so such text falls through to the
            // defined-name lookup and resolves to nothing.
            foreach (var part in SplitTop(text, ','))
            {
                var r = ResolveOne(app, part.Trim(), defaultSheet);
                if (r == null) return null;
                if (sheet != null && r.Sheet != sheet) return null;
                sheet = r.Sheet;
                areas.AddRange(r.Areas_);
            }
            return sheet == null ? null : new Range(sheet, areas);
        }

        private static Range ResolveOne(ApplicationClass app, string text, Worksheet defaultSheet)
        {
            var sheet = defaultSheet;
            var bang = LastTopIndex(text, '!');
            if (bang >= 0)
            {
                sheet = FindSheet(app, text.Substring(0, bang), defaultSheet);
                if (sheet == null) return null;
                text = text.Substring(bang + 1);
            }
            if (sheet == null) return null;
            var area = ParseArea(text);
            if (area.HasValue) return new Range(sheet, new[] { area.Value });
            // A defined name: the sheet's own names first, then the workbook's.
            var name = sheet.Names.Find(text) ?? (bang < 0 ? sheet.Book.Names.Find(text) : null);
            if (name == null) return Constants.ResolveStructured(sheet.Book, text);
            return name.RefersToRangeOrNull();
        }

        public static Area? ParseArea(string text)
        {
            var parts = text.Split(':');
            if (parts.Length > 2) return null;
            Match m1 = CellRef.Match(parts[0]);
            if (parts.Length == 1)
            {
                if (!m1.Success) return null;
                int r = int.Parse(m1.Groups[2].Value), c = ColumnNumber(m1.Groups[1].Value);
                return Valid(new Area(r, c, r, c));
            }
            var m2 = CellRef.Match(parts[1]);
            if (m1.Success && m2.Success)
            {
                int r1 = int.Parse(m1.Groups[2].Value), c1 = ColumnNumber(m1.Groups[1].Value);
                int r2 = int.Parse(m2.Groups[2].Value), c2 = ColumnNumber(m2.Groups[1].Value);
                return Valid(new Area(Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2)));
            }
            var k1 = ColRef.Match(parts[0]); var k2 = ColRef.Match(parts[1]);
            if (k1.Success && k2.Success)
            {
                int c1 = ColumnNumber(k1.Groups[1].Value), c2 = ColumnNumber(k2.Groups[1].Value);
                return Valid(new Area(1, Math.Min(c1, c2), Worksheet.MaxRows, Math.Max(c1, c2)));
            }
            var w1 = RowRef.Match(parts[0]); var w2 = RowRef.Match(parts[1]);
            if (w1.Success && w2.Success)
            {
                int r1 = int.Parse(w1.Groups[1].Value), r2 = int.Parse(w2.Groups[1].Value);
                return Valid(new Area(Math.Min(r1, r2), 1, Math.Max(r1, r2), Worksheet.MaxColumns));
            }
            return null;
        }

        private static Area? Valid(Area a) =>
            a.R1 >= 1 && a.C1 >= 1 && a.R2 <= Worksheet.MaxRows && a.C2 <= Worksheet.MaxColumns ? a : (Area?)null;

        private static Worksheet FindSheet(ApplicationClass app, string prefix, Worksheet defaultSheet)
        {
            prefix = prefix.Trim();
            if (prefix.StartsWith("'") && prefix.EndsWith("'") && prefix.Length >= 2) prefix = prefix.Substring(1, prefix.Length - 2).Replace("''", "'");
            var book = defaultSheet?.Book ?? app.ActiveWorkbook;
            if (prefix.StartsWith("["))
            {
                int close = prefix.IndexOf(']');
                if (close < 0) return null;
                var bookName = prefix.Substring(1, close - 1);
                book = app.OpenWorkbooks.FirstOrDefault(b => string.Equals(b.Name, bookName, StringComparison.OrdinalIgnoreCase));
                prefix = prefix.Substring(close + 1);
            }
            return book?.SheetList.FirstOrDefault(s => string.Equals(s.Name, prefix, StringComparison.OrdinalIgnoreCase));
        }

        private static IEnumerable<string> SplitTop(string text, char sep)
        {
            bool quoted = false;
            int start = 0;
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == '\'') quoted = !quoted;
                else if (text[i] == sep && !quoted) { yield return text.Substring(start, i - start); start = i + 1; }
            }
            yield return text.Substring(start);
        }

        private static int LastTopIndex(string text, char ch)
        {
            bool quoted = false;
            int found = -1;
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == '\'') quoted = !quoted;
                else if (text[i] == ch && !quoted) found = i;
            }
            return found;
        }

        /// <summary>
        /// This pattern matches single cells only. Whole-column and whole-row references such as
        /// A:C or 1:3 keep their form, whereas Excel's ConvertFormula makes them absolute or
        /// relative as well.
        /// </summary>
        private static readonly Regex FormulaRef = new Regex(@"(?<![A-Za-z0-9_.""])(\$?)([A-Za-z]{1,3})(\$?)(\d{1,7})(?![A-Za-z0-9_(])");

        /// <summary>Rewrites each A1 reference of a formula as absolute (1), row-absolute (2), column-absolute (3) or relative (4).</summary>
        public static string ConvertReferences(string formula, int toAbsolute)
        {
            bool rowAbs = toAbsolute == 1 || toAbsolute == 2, colAbs = toAbsolute == 1 || toAbsolute == 3;
            // Between quotes is text, not references: only the even parts are rewritten.
            var parts = formula.Split('"');
            for (int i = 0; i < parts.Length; i += 2)
                parts[i] = FormulaRef.Replace(parts[i], m => (colAbs ? "$" : "") + m.Groups[2].Value + (rowAbs ? "$" : "") + m.Groups[4].Value);
            return string.Join("\"", parts);
        }
    }
}
