// Stands in for Excel's cell value rules: what a cell gives back through Value, Value2 and
// Formula (Double, String, Boolean, Date, error codes, Nothing for empty) and how a value written
// to a cell is taken (as typed: "=..." is a formula, "12" a number), over ClosedXML cells.
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using ClosedXML.Excel;
using ExcelDna.Integration;

namespace Excel
{
    internal static class CellValues
    {
        // Excel hands a cell error to COM clients as an Int32 0x800A0000 + the error number (xlErrDiv0 = 2007 ...).
        private const int ErrorBase = unchecked((int)0x800A0000);

        public static int ErrorNumber(XLError e)
        {
            switch (e)
            {
                case XLError.NullValue: return 2000;
                case XLError.DivisionByZero: return 2007;
                case XLError.IncompatibleValue: return 2015;
                case XLError.CellReference: return 2023;
                case XLError.NameNotRecognized: return 2029;
                case XLError.NumberInvalid: return 2036;
                default: return 2042; // #N/A
            }
        }

        public static object ErrorCode(XLError e) => ErrorBase + ErrorNumber(e);

        /// <summary>An error value's formula literal (#N/A ...), or Nothing if the value is no error.</summary>
        public static string ErrorLiteral(object value) =>
            value is int code && TryError(code, out var e) ? ((XLCellValue)e).ToString(CultureInfo.InvariantCulture) : null;

        /// <summary>An error as Excel-DNA hands it to a function: ExcelError, numbered as Excel's C API numbers them.</summary>
        public static object ToExcelDna(object value) => value is int code && TryError(code, out var e) ? (object)(ExcelError)(ErrorNumber(e) - 2000) : value;

        /// <summary>What Excel-DNA gives back for a function's result: its error as the cell's, a date as its serial number.</summary>
        public static object FromExcelDna(object value)
        {
            switch (value)
            {
                case ExcelError e: return ErrorBase + 2000 + (int)e;
                case DateTime d: return d.ToOADate();
                case IConvertible c when c.GetTypeCode() >= TypeCode.SByte && c.GetTypeCode() <= TypeCode.Decimal: return c.ToDouble(CultureInfo.InvariantCulture);
                default: return value;
            }
        }

        private static bool TryError(int code, out XLError error)
        {
            foreach (XLError e in Enum.GetValues(typeof(XLError)))
                if (ErrorBase + ErrorNumber(e) == code) { error = e; return true; }
            error = default;
            return false;
        }

        public static object Read(Worksheet sheet, IXLCell cell, bool value2)
        {
            if (cell.HasFormula)
            {
                // A formula that calls an add-in's worksheet function is worked out with it (Functions.cs).
                var functions = new AddInFunctions(sheet, cell);
                if (functions.Calls(cell.FormulaA1)) return functions.Evaluate(cell.FormulaA1);
            }
            XLCellValue v;
            try
            {
                v = sheet.Application.IsCalculationManual && cell.HasFormula ? cell.CachedValue : cell.Value;
            }
            catch (Exception)
            {
                // A formula the engine cannot take (an unknown function, say) shows #NAME? as in Excel.
                return ErrorCode(XLError.NameNotRecognized);
            }
            return ToObject(v, value2);
        }

        public static object ToObject(XLCellValue v, bool value2)
        {
            switch (v.Type)
            {
                case XLDataType.Blank: return null;
                case XLDataType.Boolean: return v.GetBoolean();
                case XLDataType.Number: return v.GetNumber();
                case XLDataType.Text: return v.GetText();
                case XLDataType.Error: return ErrorCode(v.GetError());
                case XLDataType.DateTime: return value2 ? (object)v.GetDateTime().ToOADate() : v.GetDateTime();
                case XLDataType.TimeSpan: return value2 ? (object)v.GetTimeSpan().TotalDays : DateTime.FromOADate(v.GetTimeSpan().TotalDays);
                default: return v.ToString();
            }
        }

        public static object Formula(IXLCell cell)
        {
            if (cell.HasFormula) return "=" + Functions.GetFormula(cell);
            var v = ToObject(cell.Value, true);
            if (v == null) return "";
            if (v is bool b) return b ? "TRUE" : "FALSE";
            if (v is double d) return d.ToString(CultureInfo.InvariantCulture);
            if (v is int code && TryError(code, out var e)) return cell.Value.ToString(CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        public static void WriteFormula(IXLCell cell, object value) => Write(cell, value);

        /// <summary>
        /// As Excel does, a formula is calculated when it is entered, also when calculation is
        /// manual (its dependents are not), so its value can be read at once.
        /// </summary>
        private static void CalculateEntered(IXLCell cell)
        {
            try { var unused = cell.Value; }
            catch (Exception) { } // a formula the engine cannot take reads as #NAME? (Read)
        }

        /// <summary>A value written to a cell is taken as if typed in: "=..." is a formula, numbers in text become numbers.</summary>
        public static void Write(IXLCell cell, object value)
        {
            if (value is string s)
            {
                if (s.Length > 1 && s[0] == '=') { Functions.SetFormula(cell, s.Substring(1)); CalculateEntered(cell); return; }
                if (s.Length == 0) { cell.Value = Blank.Value; return; }
                if (s[0] == '\'') { cell.Value = s.Substring(1); return; }
                if (double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out var d)) { cell.Value = d; return; }
                if (string.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase)) { cell.Value = true; return; }
                if (string.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase)) { cell.Value = false; return; }
                cell.Value = s;
                return;
            }
            switch (value)
            {
                case null:
                case DBNull _:
                case System.Reflection.Missing _:
                    cell.Value = Blank.Value; break;
                case bool b: cell.Value = b; break;
                case DateTime dt: cell.Value = dt; break;
                case TimeSpan ts: cell.Value = ts; break;
                case ErrorWrapper ew when TryError(ew.ErrorCode, out var err): cell.Value = err; break;
                case IConvertible c when IsNumber(value): cell.Value = c.ToDouble(CultureInfo.InvariantCulture); break;
                default: cell.Value = Convert.ToString(value, CultureInfo.CurrentCulture); break;
            }
        }

        private static bool IsNumber(object v) => v is double || v is float || v is decimal || v is int || v is long || v is short || v is byte
                                                  || v is uint || v is ulong || v is ushort || v is sbyte;

        public static string NumberFormat(IXLCell cell)
        {
            var f = cell.Style.NumberFormat;
            if (!string.IsNullOrEmpty(f.Format)) return f.Format;
            switch (f.NumberFormatId)
            {
                case 0: return "General";
                case 1: return "0";
                case 2: return "0.00";
                case 3: return "#,##0";
                case 4: return "#,##0.00";
                case 9: return "0%";
                case 10: return "0.00%";
                case 14: return "m/d/yyyy";
                case 22: return "m/d/yyyy h:mm";
                case 49: return "@";
                default: return "General";
            }
        }
    }
}
