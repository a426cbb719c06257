// Stands in for Excel's Font, Interior, Border and Borders objects of a range (kept per cell in
// the ClosedXML styles), and the application's AutoCorrect and MultiThreadedCalculation settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ClosedXML.Excel;

namespace Excel
{
    internal static class Formats
    {
        // Excel gives colours as R + G*256 + B*65536.
        public static int ToExcelColor(XLColor color, int fallback)
        {
            try
            {
                if (color == null || color.ColorType != XLColorType.Color) return fallback;
                var c = color.Color;
                return c.R + c.G * 256 + c.B * 65536;
            }
            catch (Exception) { return fallback; }
        }

        public static XLColor FromExcelColor(object value)
        {
            int v = Convert.ToInt32(value);
            return XLColor.FromArgb(v & 0xFF, (v >> 8) & 0xFF, (v >> 16) & 0xFF);
        }

        public static int ColorIndexOf(XLColor color, int fallback)
        {
            try { return color != null && color.ColorType == XLColorType.Indexed ? color.Indexed : fallback; }
            catch (Exception) { return fallback; }
        }

        public static object FromHorizontal(XLAlignmentHorizontalValues h)
        {
            switch (h)
            {
                case XLAlignmentHorizontalValues.Left: return -4131;
                case XLAlignmentHorizontalValues.Center: return -4108;
                case XLAlignmentHorizontalValues.Right: return -4152;
                case XLAlignmentHorizontalValues.Justify: return -4130;
                case XLAlignmentHorizontalValues.Fill: return 5;
                case XLAlignmentHorizontalValues.CenterContinuous: return 7;
                default: return 1; // xlGeneral
            }
        }

        public static XLAlignmentHorizontalValues ToHorizontal(int v)
        {
            switch (v)
            {
                case -4131: return XLAlignmentHorizontalValues.Left;
                case -4108: return XLAlignmentHorizontalValues.Center;
                case -4152: return XLAlignmentHorizontalValues.Right;
                case -4130: return XLAlignmentHorizontalValues.Justify;
                case 5: return XLAlignmentHorizontalValues.Fill;
                case 7: return XLAlignmentHorizontalValues.CenterContinuous;
                default: return XLAlignmentHorizontalValues.General;
            }
        }

        public static object FromVertical(XLAlignmentVerticalValues v)
        {
            switch (v)
            {
                case XLAlignmentVerticalValues.Top: return -4160;
                case XLAlignmentVerticalValues.Center: return -4108;
                case XLAlignmentVerticalValues.Justify: return -4130;
                default: return -4107; // xlBottom
            }
        }

        public static XLAlignmentVerticalValues ToVertical(int v)
        {
            switch (v)
            {
                case -4160: return XLAlignmentVerticalValues.Top;
                case -4108: return XLAlignmentVerticalValues.Center;
                case -4130: return XLAlignmentVerticalValues.Justify;
                default: return XLAlignmentVerticalValues.Bottom;
            }
        }

        public static XLBorderStyleValues ToBorderStyle(int lineStyle, int weight)
        {
            if (lineStyle == -4142) return XLBorderStyleValues.None;                       // xlLineStyleNone
            if (lineStyle == -4119) return XLBorderStyleValues.Double;                     // xlDouble
            if (lineStyle == -4115) return weight == -4138 ? XLBorderStyleValues.MediumDashed : XLBorderStyleValues.Dashed; // xlDash
            if (lineStyle == -4118) return XLBorderStyleValues.Dotted;                     // xlDot
            if (weight == 1) return XLBorderStyleValues.Hair;                              // xlHairline
            if (weight == -4138) return XLBorderStyleValues.Medium;                        // xlMedium
            if (weight == 4) return XLBorderStyleValues.Thick;                             // xlThick
            return XLBorderStyleValues.Thin;                                               // xlContinuous, xlThin
        }

        public static int LineStyleOf(XLBorderStyleValues s)
        {
            switch (s)
            {
                case XLBorderStyleValues.None: return -4142;
                case XLBorderStyleValues.Double: return -4119;
                case XLBorderStyleValues.Dashed:
                case XLBorderStyleValues.MediumDashed: return -4115;
                case XLBorderStyleValues.Dotted: return -4118;
                default: return 1;
            }
        }

        public static int WeightOf(XLBorderStyleValues s)
        {
            switch (s)
            {
                case XLBorderStyleValues.Hair: return 1;
                case XLBorderStyleValues.Medium:
                case XLBorderStyleValues.MediumDashed: return -4138;
                case XLBorderStyleValues.Thick: return 4;
                default: return 2;
            }
        }
    }

    public class Font : MarshalByRefObject
    {
        private readonly Range _range;
        internal Font(Range range) { _range = range; }
        public ApplicationClass Application => _range.Application;
        public object Parent => _range;
        /// <summary>
        /// Reads the first cell's font only, so a range whose cells differ in a font property gives
        /// that cell's value, unlike Excel, which gives null for a property that is mixed across
        /// the range.
        /// </summary>
        private IXLFont First => _range.FirstStyle.Font;
        private void Set(Action<IXLFont> a) { foreach (var s in _range.Styles()) a(s.Font); }

        public object Name { get => First.FontName; set => Set(f => f.FontName = Convert.ToString(value)); }
        public object Size { get => First.FontSize; set => Set(f => f.FontSize = Convert.ToDouble(value)); }
        public object Bold { get => First.Bold; set => Set(f => f.Bold = Convert.ToBoolean(value)); }
        public object Italic { get => First.Italic; set => Set(f => f.Italic = Convert.ToBoolean(value)); }
        public object Strikethrough { get => First.Strikethrough; set => Set(f => f.Strikethrough = Convert.ToBoolean(value)); }
        public object Underline
        {
            get => First.Underline == XLFontUnderlineValues.None ? -4142 : First.Underline == XLFontUnderlineValues.Double ? -4119 : 2;
            set
            {
                var v = value is bool b ? (b ? 2 : -4142) : Convert.ToInt32(value);
                Set(f => f.Underline = v == -4142 ? XLFontUnderlineValues.None : v == -4119 ? XLFontUnderlineValues.Double : XLFontUnderlineValues.Single);
            }
        }
        public object Color { get => Formats.ToExcelColor(First.FontColor, 0); set => Set(f => f.FontColor = Formats.FromExcelColor(value)); }
        public object ColorIndex
        {
            get => Formats.ColorIndexOf(First.FontColor, -4105); // xlColorIndexAutomatic
            set => Set(f => f.FontColor = Convert.ToInt32(value) < 0 ? XLColor.Black : XLColor.FromIndex(Convert.ToInt32(value)));
        }
    }

    public class Interior : MarshalByRefObject
    {
        private readonly Range _range;
        internal Interior(Range range) { _range = range; }
        public ApplicationClass Application => _range.Application;
        public object Parent => _range;
        /// <summary>
        /// Reads the first cell only, so a range with mixed fills gives that cell's fill, unlike
        /// Excel, which gives null when the range's cells differ.
        /// </summary>
        private IXLFill First => _range.FirstStyle.Fill;
        private void Set(Action<IXLFill> a) { foreach (var s in _range.Styles()) a(s.Fill); }
        private bool None => First.PatternType == XLFillPatternValues.None;

        public object Color
        {
            get => None ? 16777215 : Formats.ToExcelColor(First.BackgroundColor, 16777215);
            set => Set(f => { f.PatternType = XLFillPatternValues.Solid; f.BackgroundColor = Formats.FromExcelColor(value); });
        }

        public object ColorIndex
        {
            get => None ? -4142 : Formats.ColorIndexOf(First.BackgroundColor, -4105);
            set
            {
                int i = Convert.ToInt32(value);
                Set(f =>
                {
                    if (i < 0) { f.PatternType = XLFillPatternValues.None; return; } // xlColorIndexNone
                    f.PatternType = XLFillPatternValues.Solid;
                    f.BackgroundColor = XLColor.FromIndex(i);
                });
            }
        }

        public object Pattern
        {
            // Only "no fill" and "solid" are told apart: any other fill pattern reads as xlSolid,
            // and setting any value other than xlPatternNone gives a solid fill, unlike Excel,
            // which keeps patterns such as the grey shades.
            get => None ? -4142 : 1; // xlPatternNone, xlSolid
            set => Set(f => f.PatternType = Convert.ToInt32(value) == -4142 ? XLFillPatternValues.None : XLFillPatternValues.Solid);
        }
    }

    /// <summary>One edge (xlEdgeLeft 7 ... xlInsideHorizontal 12) of a range, or all of them (index 0).</summary>
    public class Border : MarshalByRefObject
    {
        private readonly Range _range;
        private readonly int _index;
        internal Border(Range range, int index) { _range = range; _index = index; }
        public ApplicationClass Application => _range.Application;
        public object Parent => _range;

        private IEnumerable<Tuple<IXLBorder, XLBorderStyleValues?, Action<IXLBorder, XLBorderStyleValues>>> Sides()
        {
            var xl = _range.Sheet.Sheet;
            foreach (var a in _range.Areas_)
            {
                // Each area is walked to at most 10001 rows and 1001 columns from its top-left
                // cell. Cells past that are neither read nor given the border, unlike Excel, which
                // borders the whole range, such as a full column.
                for (int r = a.R1; r <= Math.Min(a.R2, a.R1 + 10000); r++)
                    for (int c = a.C1; c <= Math.Min(a.C2, a.C1 + 1000); c++)
                    {
                        var b = xl.Cell(r, c).Style.Border;
                        bool left = (_index == 0 || _index == 7) && c == a.C1, right = (_index == 0 || _index == 10) && c == a.C2 || (_index == 0 || _index == 11) && c < a.C2;
                        bool top = (_index == 0 || _index == 8) && r == a.R1, bottom = (_index == 0 || _index == 9) && r == a.R2 || (_index == 0 || _index == 12) && r < a.R2;
                        if (left) yield return Tuple.Create<IXLBorder, XLBorderStyleValues?, Action<IXLBorder, XLBorderStyleValues>>(b, b.LeftBorder, (x, s) => x.LeftBorder = s);
                        if (right) yield return Tuple.Create<IXLBorder, XLBorderStyleValues?, Action<IXLBorder, XLBorderStyleValues>>(b, b.RightBorder, (x, s) => x.RightBorder = s);
                        if (top) yield return Tuple.Create<IXLBorder, XLBorderStyleValues?, Action<IXLBorder, XLBorderStyleValues>>(b, b.TopBorder, (x, s) => x.TopBorder = s);
                        if (bottom) yield return Tuple.Create<IXLBorder, XLBorderStyleValues?, Action<IXLBorder, XLBorderStyleValues>>(b, b.BottomBorder, (x, s) => x.BottomBorder = s);
                    }
            }
        }

        /// <summary>
        /// Takes the first edge found, so mixed edges give that edge's style, unlike Excel, which
        /// gives null when the edges differ.
        /// </summary>
        private XLBorderStyleValues FirstStyle => Sides().Select(t => t.Item2 ?? XLBorderStyleValues.None).FirstOrDefault();
        private int _weight = 2;

        public object LineStyle
        {
            get => Formats.LineStyleOf(FirstStyle);
            set { var s = Formats.ToBorderStyle(Convert.ToInt32(value), _weight); foreach (var t in Sides().ToList()) t.Item3(t.Item1, s); }
        }

        public object Weight
        {
            get => Formats.WeightOf(FirstStyle);
            set { _weight = Convert.ToInt32(value); var s = Formats.ToBorderStyle(1, _weight); foreach (var t in Sides().ToList()) t.Item3(t.Item1, s); }
        }

        /// <summary>
        /// Color and ColorIndex are only stored on this object and never reach the cells' borders,
        /// unlike Excel, where setting either one recolours the border. A new Border object reads
        /// the defaults again.
        /// </summary>
        public object ColorIndex { get; set; } = -4105;
        public object Color { get; set; } = 0;
    }

    public class Borders : Border, IEnumerable
    {
        private readonly Range _range;
        internal Borders(Range range) : base(range, 0) { _range = range; }
        public Border this[object Index] => new Border(_range, Convert.ToInt32(Index));
        public int Count => 6;
        public IEnumerator GetEnumerator() => new[] { 7, 8, 9, 10, 11, 12 }.Select(i => new Border(_range, i)).GetEnumerator();
    }

    public class AutoCorrect : MarshalByRefObject
    {
        internal AutoCorrect(ApplicationClass app) { Application = app; }
        public ApplicationClass Application { get; }
        public object Parent => Application;
        public bool AutoExpandListRange { get; set; } = true;
        public bool AutoFillFormulasInLists { get; set; } = true;
        public bool CapitalizeNamesOfDays { get; set; } = true;
        public bool CorrectCapsLock { get; set; } = true;
        public bool CorrectSentenceCap { get; set; } = true;
        public bool DisplayAutoCorrectOptions { get; set; } = true;
        public bool TwoInitialCapitals { get; set; } = true;
    }

    public class MultiThreadedCalculation : MarshalByRefObject
    {
        internal MultiThreadedCalculation(ApplicationClass app) { Application = app; }
        public ApplicationClass Application { get; }
        public object Parent => Application;
        public bool Enabled { get; set; } = true;
        public int ThreadCount { get; set; } = Environment.ProcessorCount;
        public int ThreadMode { get; set; } = 0; // xlThreadModeAutomatic
    }
}
