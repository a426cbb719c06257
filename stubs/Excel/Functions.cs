// Stands in for the worksheet functions Excel has and ClosedXML's calculation lacks: a formula
// that uses one is handed to ClosedXML in an equivalent form it calculates, and reads back as
// written. RANK(number, ref, [order]) is the position the number would take in ref sorted
// descending (order 0 or omitted) or ascending: 1 + the count of greater (or smaller) numbers,
// #N/A when the number is not in ref.
// The worksheet functions the add-ins register (through Excel-DNA, whose part the host plays) are
// called where a formula names them: each call is worked out first and its result put into the
// formula in its place (StandIns.FunctionCalls, shared with the SpreadsheetGear stand-in).
// A reference qualified with the name of the formula's own workbook ([Book1]Sheet1!A1, as an
// external Address gives it) is read, as Excel reads it, as that sheet's reference.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using ClosedXML.Excel;

namespace Excel
{
    internal static class Functions
    {
        private static readonly ConditionalWeakTable<IXLWorksheet, Dictionary<string, Tuple<string, string>>> Written =
            new ConditionalWeakTable<IXLWorksheet, Dictionary<string, Tuple<string, string>>>();

        /// <summary>Sets the cell's formula (A1 text without "="), rewritten where ClosedXML needs it.</summary>
        public static void SetFormula(IXLCell cell, string formula)
        {
            cell.FormulaA1 = Rewrite(formula, Workbook.NameOf(cell.Worksheet.Workbook));
            var calculated = cell.FormulaA1; // ClosedXML writes some references its own way ("Sheet1!C3:C3" as "Sheet1!C3")
            var written = Written.GetOrCreateValue(cell.Worksheet);
            var key = cell.Address.ToString();
            if (calculated == formula) written.Remove(key);
            else written[key] = Tuple.Create(calculated, formula);
        }

        /// <summary>The formula as it was written (A1 text without "=").</summary>
        public static string GetFormula(IXLCell cell)
        {
            var formula = cell.FormulaA1;
            if (Written.TryGetValue(cell.Worksheet, out var written) && written.TryGetValue(cell.Address.ToString(), out var entry) && entry.Item1 == formula)
                return entry.Item2;
            return formula;
        }

        private static readonly Regex BookPrefix = new Regex(@"\G\[([^\[\]]+)\](?=[^\[\]!""]+!)");

        internal static string Rewrite(string formula, string book)
        {
            var result = new StringBuilder();
            int i = 0;
            while (i < formula.Length)
            {
                char ch = formula[i];
                if (ch == '"')
                {
                    int end = formula.IndexOf('"', i + 1);
                    while (end >= 0 && end + 1 < formula.Length && formula[end + 1] == '"') end = formula.IndexOf('"', end + 2);
                    end = end < 0 ? formula.Length - 1 : end;
                    result.Append(formula, i, end - i + 1);
                    i = end + 1;
                    continue;
                }
                var prefix = BookPrefix.Match(formula, i);
                if (prefix.Success && string.Equals(prefix.Groups[1].Value, book, StringComparison.OrdinalIgnoreCase))
                {
                    i += prefix.Length;
                    continue;
                }
                if (IsCall(formula, i, "RANK(") && TryArguments(formula, i + 5, out var args, out var next) && (args.Count == 2 || args.Count == 3))
                {
                    string number = Rewrite(args[0], book), reference = Rewrite(args[1], book);
                    string order = args.Count == 3 ? Rewrite(args[2], book) : "0";
                    result.Append($"IF(COUNTIF({reference},{number})=0,NA(),COUNTIF({reference},IF(({order})=0,\">\",\"<\")&({number}))+1)");
                    i = next;
                    continue;
                }
                result.Append(ch);
                i++;
            }
            return result.ToString();
        }

        private static bool IsCall(string text, int at, string name) =>
            string.Compare(text, at, name, 0, name.Length, StringComparison.OrdinalIgnoreCase) == 0 &&
            (at == 0 || !(char.IsLetterOrDigit(text[at - 1]) || text[at - 1] == '.' || text[at - 1] == '_'));

        /// <summary>The arguments of a call whose "(" ends before start, split at top-level commas.</summary>
        private static bool TryArguments(string text, int start, out List<string> args, out int next)
        {
            args = new List<string>();
            int depth = 0, from = start;
            for (int i = start; i < text.Length; i++)
            {
                char ch = text[i];
                if (ch == '"')
                {
                    i = text.IndexOf('"', i + 1);
                    while (i >= 0 && i + 1 < text.Length && text[i + 1] == '"') i = text.IndexOf('"', i + 2);
                    if (i < 0) break;
                }
                else if (ch == '(' || ch == '{') depth++;
                else if ((ch == ')' || ch == '}') && depth > 0) depth--;
                else if (ch == ',' && depth == 0) { args.Add(text.Substring(from, i - from).Trim()); from = i + 1; }
                else if (ch == ')')
                {
                    args.Add(text.Substring(from, i - from).Trim());
                    next = i + 1;
                    return true;
                }
            }
            next = text.Length;
            return false;
        }
    }

    /// <summary>
    /// A cell's formula (or formula text on a sheet) with the add-ins' worksheet functions: the
    /// registered macros that give a value. As Excel-DNA does, a function gets an error as
    /// ExcelError, and its ExcelError, or the add-in's answer when it throws, shows as the error.
    /// </summary>
    internal sealed class AddInFunctions : StandIns.FunctionCalls
    {
        private readonly ApplicationClass _app;

        internal AddInFunctions(Worksheet sheet, IXLCell cell) : base(sheet.Sheet, cell?.Address.ToString()) { _app = sheet.Application; }

        protected override bool IsFunction(string name) => _app.WorksheetFunctionNamed(name) != null;

        protected override object Call(string name, List<object> arguments)
        {
            try
            {
                return CellValues.FromExcelDna(_app.Call(_app.WorksheetFunctionNamed(name), arguments.Select(CellValues.ToExcelDna).ToArray()));
            }
            catch (Exception ex) when (!(ex is OutOfMemoryException))
            {
                return CellValues.FromExcelDna(ExcelDna.Integration.ExcelIntegration.HandleUnhandledException(ex));
            }
        }

        protected override object FromEngine(XLCellValue value) => CellValues.ToObject(value, false);

        protected override string ErrorLiteral(object value) => CellValues.ErrorLiteral(value);

        protected override object NameError => CellValues.ErrorCode(XLError.NameNotRecognized);
    }
}
