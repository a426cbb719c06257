// Stands in for two things Excel's formula language has: array constants ({"a","b";1,2}), which a
// name may refer to (Names.Add with an array value) and Evaluate gives back as an array; and
// structured references to a table's column ("Table[Column]", "Table[]" for its data body).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Excel
{
    internal static class Constants
    {
        /// <summary>An array as Excel writes it in a formula: rows split by ';', items by ','.</summary>
        public static string FormatArray(Array values)
        {
            if (values.Rank == 2)
            {
                var rows = new List<string>();
                for (int r = values.GetLowerBound(0); r <= values.GetUpperBound(0); r++)
                {
                    var row = new List<string>();
                    for (int c = values.GetLowerBound(1); c <= values.GetUpperBound(1); c++) row.Add(FormatItem(values.GetValue(r, c)));
                    rows.Add(string.Join(",", row));
                }
                return "{" + string.Join(";", rows) + "}";
            }
            return "{" + string.Join(",", values.Cast<object>().Select(FormatItem)) + "}";
        }

        private static string FormatItem(object value)
        {
            switch (value)
            {
                case null: return "\"\"";
                case string s: return "\"" + s.Replace("\"", "\"\"") + "\"";
                case bool b: return b ? "TRUE" : "FALSE";
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// The values of an array constant: one row gives a one-dimensional array, several rows a
        /// two-dimensional one (as Evaluate gives them). Nothing when the text is no array constant.
        /// </summary>
        public static object ParseArray(string text)
        {
            text = text?.Trim().TrimStart('=').Trim();
            if (text == null || text.Length < 2 || text[0] != '{' || text[text.Length - 1] != '}') return null;
            var rows = new List<List<object>> { new List<object>() };
            var item = new StringBuilder();
            bool quoted = false, wasQuoted = false;
            for (int i = 1; i < text.Length - 1; i++)
            {
                char ch = text[i];
                if (quoted)
                {
                    if (ch == '"' && i + 1 < text.Length - 1 && text[i + 1] == '"') { item.Append('"'); i++; }
                    else if (ch == '"') quoted = false;
                    else item.Append(ch);
                }
                else if (ch == '"') { quoted = true; wasQuoted = true; }
                else if (ch == ',' || ch == ';')
                {
                    rows.Last().Add(ParseItem(item.ToString(), wasQuoted));
                    item.Clear(); wasQuoted = false;
                    if (ch == ';') rows.Add(new List<object>());
                }
                else item.Append(ch);
            }
            rows.Last().Add(ParseItem(item.ToString(), wasQuoted));
            if (rows.Count == 1) return rows[0].ToArray();
            var result = new object[rows.Count, rows.Max(r => r.Count)];
            for (int r = 0; r < rows.Count; r++)
                for (int c = 0; c < rows[r].Count; c++) result[r, c] = rows[r][c];
            return result;
        }

        private static object ParseItem(string text, bool quoted)
        {
            if (quoted) return text;
            text = text.Trim();
            if (string.Equals(text, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(text, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
            return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var number) ? (object)number : text;
        }

        private static readonly Regex Structured = new Regex(@"^(?<table>[A-Za-z_\\][\w.]*)\[(?<column>[^\[\]]*)\]$");

        /// <summary>"Table[Column]": that column's data body; "Table[]": the table's data body. Tables are named per workbook.</summary>
        public static Range ResolveStructured(Workbook book, string text)
        {
            var match = Structured.Match(text.Trim());
            if (!match.Success) return null;
            foreach (var sheet in book.SheetList)
            {
                var table = sheet.ListObjects.Cast<ListObject>().FirstOrDefault(t => string.Equals(t.Name, match.Groups["table"].Value, StringComparison.OrdinalIgnoreCase));
                if (table == null) continue;
                string column = match.Groups["column"].Value.Trim();
                if (column.Length == 0) return table.DataBodyRange;
                var field = table.ListColumns.Cast<ListColumn>().FirstOrDefault(c => string.Equals(c.Name, column, StringComparison.OrdinalIgnoreCase));
                return field?.DataBodyRange;
            }
            return null;
        }
    }
}
