// Stands in for Excel's Validation and Comment objects of a range (kept in the ClosedXML sheet)
// and the application's ErrorCheckingOptions.
using System;
using System.Linq;
using ClosedXML.Excel;

namespace Excel
{
    public class Validation : MarshalByRefObject
    {
        private readonly Range _range;
        internal Validation(Range range) { _range = range; }
        public ApplicationClass Application => _range.Application;
        public object Parent => _range;

        private IXLCell FirstCell => _range.Sheet.Sheet.Cell(_range.Row, _range.Column);

        /// <summary>The rule of the range's first cell; as in Excel, reading a rule that is not there fails.</summary>
        private IXLDataValidation Rule => FirstCell.HasDataValidation ? FirstCell.GetDataValidation() : throw Errors.Com();

        private static readonly XLAllowedValues[] Types =
            { XLAllowedValues.AnyValue, XLAllowedValues.WholeNumber, XLAllowedValues.Decimal, XLAllowedValues.List,
              XLAllowedValues.Date, XLAllowedValues.Time, XLAllowedValues.TextLength, XLAllowedValues.Custom };

        // xlBetween 1 ... xlLessEqual 8
        private static readonly XLOperator[] Operators =
            { XLOperator.Between, XLOperator.NotBetween, XLOperator.EqualTo, XLOperator.NotEqualTo,
              XLOperator.GreaterThan, XLOperator.LessThan, XLOperator.EqualOrGreaterThan, XLOperator.EqualOrLessThan };

        public void Add(object Type, object AlertStyle = null, object Operator = null, object Formula1 = null, object Formula2 = null)
        {
            if (FirstCell.HasDataValidation) throw Errors.Com("Application-defined or object-defined error");
            int type = Convert.ToInt32(Type);
            if (type < 0 || type >= Types.Length) throw Errors.Com();
            string f1 = Formula1 == null ? null : Convert.ToString(Formula1), f2 = Formula2 == null ? null : Convert.ToString(Formula2);
            foreach (var a in _range.Areas_)
            {
                var rule = _range.Sheet.Sheet.Range(a.R1, a.C1, a.R2, a.C2).CreateDataValidation();
                rule.AllowedValues = Types[type];
                int style = AlertStyle == null ? 1 : Convert.ToInt32(AlertStyle);
                rule.ErrorStyle = style == 2 ? XLErrorStyle.Warning : style == 3 ? XLErrorStyle.Information : XLErrorStyle.Stop;
                if (Types[type] == XLAllowedValues.List)
                {
                    rule.List(f1 ?? "", true);
                }
                else if (Types[type] == XLAllowedValues.Custom)
                {
                    rule.Custom(f1 ?? "");
                }
                else if (Types[type] != XLAllowedValues.AnyValue)
                {
                    int op = Operator == null ? 1 : Convert.ToInt32(Operator);
                    rule.Operator = op >= 1 && op <= Operators.Length ? Operators[op - 1] : XLOperator.Between;
                    if (rule.Operator == XLOperator.Between || rule.Operator == XLOperator.NotBetween) { rule.MinValue = f1; rule.MaxValue = f2; }
                    else rule.Value = f1;
                }
            }
        }

        public void Delete()
        {
            // Removes every rule that touches any of the range's areas, together with that rule's
            // cells outside the range, whereas Excel clears validation only from the range's own
            // cells.
            foreach (var a in _range.Areas_)
                _range.Sheet.Sheet.DataValidations.Delete(v => v.Ranges.Any(r => Range.ToArea(r) is var b && b.R1 <= a.R2 && a.R1 <= b.R2 && b.C1 <= a.C2 && a.C1 <= b.C2));
        }

        public int Type => Array.IndexOf(Types, Rule.AllowedValues);
        public int AlertStyle => Rule.ErrorStyle == XLErrorStyle.Warning ? 2 : Rule.ErrorStyle == XLErrorStyle.Information ? 3 : 1;
        public int Operator => Array.IndexOf(Operators, Rule.Operator) + 1;

        public string Formula1
        {
            get
            {
                var rule = Rule;
                var text = rule.Operator == XLOperator.Between || rule.Operator == XLOperator.NotBetween ? rule.MinValue : rule.Value;
                if (rule.AllowedValues == XLAllowedValues.List && text != null && text.Length >= 2 && text.StartsWith("\"") && text.EndsWith("\""))
                    text = text.Substring(1, text.Length - 2);
                return text ?? "";
            }
        }

        public string Formula2 => Rule.Operator == XLOperator.Between || Rule.Operator == XLOperator.NotBetween ? Rule.MaxValue ?? "" : "";

        public bool InCellDropDown
        {
            get => Rule.InCellDropdown;
            set => Rule.InCellDropdown = value;
        }
    }

    public class Comment : MarshalByRefObject
    {
        private readonly IXLCell _cell;
        private readonly Range _range;
        internal Comment(Range range, IXLCell cell) { _range = range; _cell = cell; }
        public ApplicationClass Application => _range.Application;
        public object Parent => _range;

        /// <summary>
        /// Start and Overwrite are ignored: a given text always replaces the whole comment, whereas
        /// Excel places it at character Start and inserts it unless Overwrite is true.
        /// </summary>
        public string Text(object Text = null, object Start = null, object Overwrite = null)
        {
            if (Text != null)
            {
                _cell.GetComment().Delete();
                _cell.CreateComment().AddText(Convert.ToString(Text));
            }
            return _cell.HasComment ? _cell.GetComment().Text : "";
        }

        public void Delete() => _cell.GetComment().Delete();
    }

    public class ErrorCheckingOptions : MarshalByRefObject
    {
        internal ErrorCheckingOptions(ApplicationClass app) { Application = app; }
        public ApplicationClass Application { get; }
        public object Parent => Application;
        /// <summary>
        /// This is the only switch kept, whereas Excel's ErrorCheckingOptions also has others, such
        /// as NumberAsText and EvaluateToError.
        /// </summary>
        public bool BackgroundChecking { get; set; } = true;
    }
}
