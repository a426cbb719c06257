// Stands in for SpreadsheetGear's formula evaluation: ClosedXML evaluates the formula; calls of
// custom functions registered on the workbook set are evaluated first, by the functions
// themselves, and their results put into the formula in their place.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using ClosedXML.Excel;
using SpreadsheetGear.CustomFunctions;

namespace SpreadsheetGear
{
    internal static class Evaluator
    {
        /// <summary>Evaluates formula text (with or without its "=") on a sheet, at a cell when given.</summary>
        internal static object Evaluate(Worksheet sheet, string formula, string cellAddress)
        {
            var text = formula.Trim();
            if (text.StartsWith("=")) text = text.Substring(1);
            var functions = sheet.Book.Set.Functions;
            if (functions.Count > 0)
            {
                // A formula that is one custom call gives the function's own result, errors included.
                if (TryCall(sheet, text, 0, cellAddress, out var end, out var result) && end == text.Length) return result;
                text = Substitute(sheet, text, cellAddress);
            }
            try
            {
                return CellValues.ToObject(sheet.Sheet.Evaluate(text, cellAddress ?? "A1"));
            }
            catch (Exception ex) when (!(ex is OutOfMemoryException))
            {
                // Formula text the engine cannot read gives #NAME?, as in a cell.
                return ValueError.Name;
            }
        }

        internal static bool CallsCustomFunction(Worksheet sheet, string formula)
        {
            var functions = sheet.Book.Set.Functions;
            if (functions.Count == 0) return false;
            for (int i = 0; i < formula.Length; i++)
            {
                if (formula[i] == '"') { i = SkipQuoted(formula, i) - 1; continue; }
                if (IsNameStart(formula, i))
                {
                    int j = NameEnd(formula, i);
                    if (j < formula.Length && formula[j] == '(' && functions.ContainsKey(formula.Substring(i, j - i))) return true;
                    i = j - 1;
                }
            }
            return false;
        }

        private static string Substitute(Worksheet sheet, string text, string cellAddress)
        {
            var sb = new StringBuilder();
            int i = 0;
            while (i < text.Length)
            {
                char ch = text[i];
                if (ch == '"' || ch == '\'')
                {
                    int j = SkipQuoted(text, i);
                    sb.Append(text, i, j - i);
                    i = j;
                }
                else if (IsNameStart(text, i))
                {
                    if (TryCall(sheet, text, i, cellAddress, out var end, out var result))
                    {
                        sb.Append(Literal(result));
                        i = end;
                    }
                    else
                    {
                        int j = NameEnd(text, i);
                        sb.Append(text, i, j - i);
                        i = j;
                    }
                }
                else
                {
                    sb.Append(ch);
                    i++;
                }
            }
            return sb.ToString();
        }

        /// <summary>Runs the custom function called at position start, if one is; end is the position after its ")".</summary>
        private static bool TryCall(Worksheet sheet, string text, int start, string cellAddress, out int end, out object result)
        {
            end = start;
            result = null;
            if (!IsNameStart(text, start)) return false;
            int nameEnd = NameEnd(text, start);
            if (nameEnd >= text.Length || text[nameEnd] != '(') return false;
            if (!sheet.Book.Set.Functions.TryGetValue(text.Substring(start, nameEnd - start), out var function)) return false;

            var args = new List<object>();
            int depth = 0, argStart = nameEnd + 1, i = nameEnd + 1;
            for (; i < text.Length; i++)
            {
                char ch = text[i];
                if (ch == '"' || ch == '\'') { i = SkipQuoted(text, i) - 1; continue; }
                if (ch == '(' || ch == '{') depth++;
                else if ((ch == ')' || ch == '}') && depth > 0) depth--;
                else if ((ch == ',' || ch == ')') && depth == 0)
                {
                    var arg = text.Substring(argStart, i - argStart).Trim();
                    if (!(ch == ')' && args.Count == 0 && arg.Length == 0))
                        args.Add(arg.Length == 0 ? null : Evaluate(sheet, arg, cellAddress));
                    argStart = i + 1;
                    if (ch == ')') break;
                }
            }
            if (i >= text.Length) return false; // no closing bracket

            var value = new Value();
            function.Evaluate(new Arguments(args), value);
            result = value.Result;
            end = i + 1;
            return true;
        }

        private static string Literal(object value)
        {
            switch (value)
            {
                case null: return "\"\"";
                case double d: return d.ToString("R", CultureInfo.InvariantCulture);
                case ValueError e: return CellValues.ErrorLiteral(e);
                default: return "\"" + value.ToString().Replace("\"", "\"\"") + "\"";
            }
        }

        private static bool IsNameStart(string text, int i) =>
            (char.IsLetter(text[i]) || text[i] == '_') && (i == 0 || !IsNameChar(text[i - 1]));

        private static bool IsNameChar(char ch) => char.IsLetterOrDigit(ch) || ch == '_' || ch == '.';

        private static int NameEnd(string text, int i)
        {
            while (i < text.Length && IsNameChar(text[i])) i++;
            return i;
        }

        /// <summary>Position after a quoted text or sheet name starting at i (doubled quotes stay inside).</summary>
        private static int SkipQuoted(string text, int i)
        {
            char quote = text[i];
            i++;
            while (i < text.Length)
            {
                if (text[i] == quote)
                {
                    if (i + 1 < text.Length && text[i + 1] == quote) { i += 2; continue; }
                    return i + 1;
                }
                i++;
            }
            return i;
        }
    }
}
