// Shared by the stand-ins for SpreadsheetGear and for Excel (stubs/Excel compiles this file too):
// formula text calculated by ClosedXML, in which the calls of functions registered from outside
// the engine (SpreadsheetGear's custom functions, the worksheet functions an add-in registers
// with Excel) are worked out first, by the functions themselves, and their results put into the
// formula in their place.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using ClosedXML.Excel;

namespace StandIns
{
    internal abstract class FunctionCalls
    {
        private readonly IXLWorksheet _sheet;
        private readonly string _cellAddress;

        /// <summary>Formula text on a sheet, calculated at a cell when one is given.</summary>
        protected FunctionCalls(IXLWorksheet sheet, string cellAddress)
        {
            _sheet = sheet;
            _cellAddress = cellAddress;
        }

        /// <summary>Whether the name is a registered function.</summary>
        protected abstract bool IsFunction(string name);

        /// <summary>Calls the registered function with its arguments' values (Nothing for one left out).</summary>
        protected abstract object Call(string name, List<object> arguments);

        /// <summary>A value ClosedXML gives, as the engine gives it.</summary>
        protected abstract object FromEngine(XLCellValue value);

        /// <summary>The formula literal of the engine's error value, or Nothing if the value is no error.</summary>
        protected abstract string ErrorLiteral(object value);

        /// <summary>The engine's #NAME? error.</summary>
        protected abstract object NameError { get; }

        /// <summary>Evaluates formula text (with or without its "=").</summary>
        internal object Evaluate(string formula)
        {
            var text = formula.Trim();
            if (text.StartsWith("=")) text = text.Substring(1);
            // A formula that is one call of a registered function gives the function's own result, errors included.
            if (TryCall(text, 0, out var end, out var result) && end == text.Length) return result;
            try
            {
                return FromEngine(_sheet.Evaluate(Substitute(text), _cellAddress ?? "A1"));
            }
            catch (Exception ex) when (!(ex is OutOfMemoryException))
            {
                // Formula text the engine cannot read gives #NAME?, as in a cell.
                return NameError;
            }
        }

        /// <summary>Whether the formula calls a registered function.</summary>
        internal bool Calls(string formula)
        {
            for (int i = 0; i < formula.Length; i++)
            {
                if (formula[i] == '"' || formula[i] == '\'') { i = SkipQuoted(formula, i) - 1; continue; }
                if (IsNameStart(formula, i))
                {
                    int j = NameEnd(formula, i);
                    if (j < formula.Length && formula[j] == '(' && IsFunction(formula.Substring(i, j - i))) return true;
                    i = j - 1;
                }
            }
            return false;
        }

        private string Substitute(string text)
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
                    if (TryCall(text, i, out var end, out var result))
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

        /// <summary>Runs the registered function called at position start, if one is; end is the position after its ")".</summary>
        private bool TryCall(string text, int start, out int end, out object result)
        {
            end = start;
            result = null;
            if (!IsNameStart(text, start)) return false;
            int nameEnd = NameEnd(text, start);
            if (nameEnd >= text.Length || text[nameEnd] != '(') return false;
            var name = text.Substring(start, nameEnd - start);
            if (!IsFunction(name)) return false;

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
                        args.Add(arg.Length == 0 ? null : Evaluate(arg));
                    argStart = i + 1;
                    if (ch == ')') break;
                }
            }
            if (i >= text.Length) return false; // no closing bracket

            result = Call(name, args);
            end = i + 1;
            return true;
        }

        private string Literal(object value)
        {
            var error = ErrorLiteral(value);
            if (error != null) return error;
            switch (value)
            {
                case null: return "\"\"";
                case bool b: return b ? "TRUE" : "FALSE";
                case DateTime d: return d.ToOADate().ToString("R", CultureInfo.InvariantCulture);
                case IConvertible c when c.GetTypeCode() >= TypeCode.SByte && c.GetTypeCode() <= TypeCode.Decimal:
                    return c.ToDouble(CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture);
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
