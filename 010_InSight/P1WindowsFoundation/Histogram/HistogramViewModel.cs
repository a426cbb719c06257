/*
 * A view model turns raw bin counts into five frozen point collections: combined RGB, luma, red,
 * green and blue. Each is built by HistogramCurves.Outline in the area the tick lists give. A
 * code-built view binds one Polygon to each collection inside a clipping canvas. Every Update
 * method replaces its whole collection through Set, so the bound polygon redraws. Since no peak is
 * passed, each curve is scaled to its own highest bin. Fill flags and HasBorder switch styles
 * through data triggers.
 */
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Shapes;
using Caliburn.Micro;

namespace P1WindowsFoundation.Histogram;

/// <summary>
/// A histogram display: the combined RGB curve and optional luma, red, green and blue outlines,
/// drawn in the area the tick lists span (their last value is the width and height).
/// </summary>
public class HistogramViewModel : Screen
{
    private PointCollection _rgb = new();
    private PointCollection _luma = new();
    private PointCollection _red = new();
    private PointCollection _green = new();
    private PointCollection _blue = new();
    private bool _hasBorder;
    private bool _fillRed;
    private bool _fillGreen;
    private bool _fillBlue;

    public HistogramViewModel(List<double> xTicks, List<double> yTicks)
    {
        // Null tick lists become empty ones, so Width and Height fall back to 256 and 100.
        XTicks = xTicks ?? new List<double>();
        YTicks = yTicks ?? new List<double>();
    }

    public List<double> XTicks { get; }

    public List<double> YTicks { get; }

    /// <summary>
    /// This is the largest tick, not the last one. For example, ticks {0, 64, 128, 255} give a
    /// width of 255.
    /// </summary>
    public double Width => XTicks.Count > 0 ? XTicks.Max() : 256;

    public double Height => YTicks.Count > 0 ? YTicks.Max() : 100;

    /// <summary>
    /// The setter is private and each curve is replaced whole, never edited in place, so a binding
    /// sees a new value.
    /// </summary>
    public PointCollection RgbPoints { get => _rgb; private set => Set(ref _rgb, value); }

    public PointCollection LumaPoints { get => _luma; private set => Set(ref _luma, value); }

    public PointCollection RedPoints { get => _red; private set => Set(ref _red, value); }

    public PointCollection GreenPoints { get => _green; private set => Set(ref _green, value); }

    public PointCollection BluePoints { get => _blue; private set => Set(ref _blue, value); }

    public bool HasBorder { get => _hasBorder; set => Set(ref _hasBorder, value); }

    /// <summary>Fill the red outline instead of drawing its line only.</summary>
    public bool FillRed { get => _fillRed; set => Set(ref _fillRed, value); }

    public bool FillGreen { get => _fillGreen; set => Set(ref _fillGreen, value); }

    public bool FillBlue { get => _fillBlue; set => Set(ref _fillBlue, value); }

    /// <summary>The combined curve: each bin is the highest of the three channels.</summary>
    public void Update(int[] red, int[] green, int[] blue)
    {
        // A null channel leaves the previous RGB curve as it was. UpdateLuma behaves differently:
        // Luma returns an empty array, which empties that curve.
        if (red == null || green == null || blue == null)
            return;
        // Channels of 256, 256 and 128 bins give 128 bins, and the outline spreads them over the
        // full width.
        var length = Math.Min(red.Length, Math.Min(green.Length, blue.Length));
        var combined = new int[length];
        for (var i = 0; i < length; i++)
            combined[i] = Math.Max(red[i], Math.Max(green[i], blue[i]));
        RgbPoints = ToPoints(combined);
    }

    public void UpdateLuma(int[] red, int[] green, int[] blue) => LumaPoints = ToPoints(HistogramCurves.Luma(red, green, blue));

    /// <summary>
    /// Null or empty bins give no points from Outline, so the curve is emptied.
    /// </summary>
    public void UpdateRed(int[] red) => RedPoints = ToPoints(red);

    public void UpdateGreen(int[] green) => GreenPoints = ToPoints(green);

    public void UpdateBlue(int[] blue) => BluePoints = ToPoints(blue);

    public void Clear()
    {
        RgbPoints = new PointCollection();
        LumaPoints = new PointCollection();
        RedPoints = new PointCollection();
        GreenPoints = new PointCollection();
        BluePoints = new PointCollection();
    }

    /// <summary>
    /// Width and Height are read at call time, so the points depend on the tick lists as they stand
    /// now. Freezing makes the collection unchangeable and readable from other threads.
    /// </summary>
    private PointCollection ToPoints(int[] bins)
    {
        var points = new PointCollection();
        foreach (var (x, y) in HistogramCurves.Outline(bins, Width, Height))
            points.Add(new Point(x, y));
        points.Freeze();
        return points;
    }
}

/// <summary>The view of a <see cref="HistogramViewModel"/>.</summary>
public class HistogramView : UserControl
{
    public HistogramView()
    {
        var canvas = new Canvas { ClipToBounds = true, Background = Brushes.Transparent };
        // These bindings have no source, so they read the DataContext, which must be a
        // HistogramViewModel.
        canvas.SetBinding(WidthProperty, new Binding(nameof(HistogramViewModel.Width)));
        canvas.SetBinding(HeightProperty, new Binding(nameof(HistogramViewModel.Height)));
        // Children are drawn in the order they are added. The grey RGB area lies at the bottom,
        // always filled, and the luma line lies on top.
        canvas.Children.Add(Curve(nameof(HistogramViewModel.RgbPoints), Color.FromArgb(0xA0, 0xC0, 0xC0, 0xC0), true, null));
        canvas.Children.Add(Curve(nameof(HistogramViewModel.RedPoints), Colors.Red, false, nameof(HistogramViewModel.FillRed)));
        canvas.Children.Add(Curve(nameof(HistogramViewModel.GreenPoints), Colors.LimeGreen, false, nameof(HistogramViewModel.FillGreen)));
        canvas.Children.Add(Curve(nameof(HistogramViewModel.BluePoints), Colors.DodgerBlue, false, nameof(HistogramViewModel.FillBlue)));
        canvas.Children.Add(Curve(nameof(HistogramViewModel.LumaPoints), Colors.White, false, null));

        var border = new Border { Child = canvas, BorderBrush = Brushes.Gray };
        // BorderThickness is not set locally, so the style trigger can apply it. A local value
        // would outrank the trigger.
        var withBorder = new DataTrigger { Binding = new Binding(nameof(HistogramViewModel.HasBorder)), Value = true };
        withBorder.Setters.Add(new Setter(Border.BorderThicknessProperty, new Thickness(1)));
        border.Style = new Style(typeof(Border)) { Triggers = { withBorder } };
        Content = border;
    }

    private static Polygon Curve(string pointsPath, Color color, bool filled, string fillPath)
    {
        // A locally set Fill would outrank the style trigger, so a curve takes either filled or
        // fillPath. The calls above never pass both.
        var polygon = new Polygon { Stroke = new SolidColorBrush(color), StrokeThickness = 1 };
        if (filled)
            polygon.Fill = new SolidColorBrush(color);
        polygon.SetBinding(Polygon.PointsProperty, new Binding(pointsPath));
        if (fillPath != null)
        {
            var fill = new DataTrigger { Binding = new Binding(fillPath), Value = true };
            // The fill uses the same hue at alpha 0x80, so the outline stays opaque and the area
            // shows through.
            fill.Setters.Add(new Setter(Shape.FillProperty, new SolidColorBrush(Color.FromArgb(0x80, color.R, color.G, color.B))));
            polygon.Style = new Style(typeof(Polygon)) { Triggers = { fill } };
        }
        return polygon;
    }
}
