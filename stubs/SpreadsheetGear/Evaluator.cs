// Stands in for SpreadsheetGear's formula evaluation: ClosedXML evaluates the formula; calls of
// custom functions registered on the workbook set are evaluated first, by the functions
// themselves, and their results put into the formula in their place (FunctionCalls.cs).
using System.Collections.Generic;
using ClosedXML.Excel;
using SpreadsheetGear.CustomFunctions;

namespace SpreadsheetGear
{
    internal sealed class Evaluator : StandIns.FunctionCalls
    {
        private readonly Worksheet _sheet;

        private Evaluator(Worksheet sheet, string cellAddress) : base(sheet.Sheet, cellAddress) { _sheet = sheet; }

        /// <summary>Evaluates formula text (with or without its "=") on a sheet, at a cell when given.</summary>
        internal static object Evaluate(Worksheet sheet, string formula, string cellAddress) =>
            new Evaluator(sheet, cellAddress).Evaluate(formula);

        internal static bool CallsCustomFunction(Worksheet sheet, string formula) =>
            sheet.Book.Set.Functions.Count > 0 && new Evaluator(sheet, null).Calls(formula);

        protected override bool IsFunction(string name) => _sheet.Book.Set.Functions.ContainsKey(name);

        protected override object Call(string name, List<object> arguments)
        {
            var value = new Value();
            _sheet.Book.Set.Functions[name].Evaluate(new Arguments(arguments), value);
            return value.Result;
        }

        protected override object FromEngine(XLCellValue value) => CellValues.ToObject(value);

        protected override string ErrorLiteral(object value) => value is ValueError e ? CellValues.ErrorLiteral(e) : null;

        protected override object NameError => ValueError.Name;
    }
}
