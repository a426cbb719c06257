// Histogram curves for display, computed without WPF types so a plain net10.0 project can compile
// and test this file.
namespace P1WindowsFoundation.Histogram;

public static class HistogramCurves
{
    /// <summary>
    /// The luma of three channels, bin by bin (Rec. 601 weights); the length is that of the
    /// shortest channel.
    /// </summary>
    public static int[] Luma(int[] red, int[] green, int[] blue)
    {
        if (red == null || green == null || blue == null)
            return Array.Empty<int>();
        var length = Math.Min(red.Length, Math.Min(green.Length, blue.Length));
        var luma = new int[length];
        for (var i = 0; i < length; i++)
            luma[i] = (int)Math.Round(0.299 * red[i] + 0.587 * green[i] + 0.114 * blue[i]);
        return luma;
    }

    /// <summary>
    /// The outline of one channel in a width x height area: one point per bin, x spread evenly
    /// from 0 to width, y from height (empty bin) up to 0 (fullest bin, or the given peak), plus
    /// the two base corners so that the outline can be filled. Empty data gives no points.
    /// </summary>
    public static (double X, double Y)[] Outline(int[] bins, double width, double height, double peak = 0)
    {
        if (bins == null || bins.Length == 0 || width <= 0 || height <= 0)
            return Array.Empty<(double, double)>();
        if (peak <= 0)
            peak = bins.Max();
        var points = new (double X, double Y)[bins.Length + 2];
        var step = bins.Length > 1 ? width / (bins.Length - 1) : 0;
        points[0] = (0, height);
        for (var i = 0; i < bins.Length; i++)
        {
            var value = peak > 0 ? Math.Min(bins[i], peak) / peak : 0;
            points[i + 1] = (i * step, height - value * height);
        }
        points[bins.Length + 1] = (width, height);
        return points;
    }

    /// <summary>The highest bin over several channels, for drawing them on one scale.</summary>
    public static int Peak(params int[][] channels) =>
        channels.Where(c => c != null && c.Length > 0).Select(c => c.Max()).DefaultIfEmpty(0).Max();
}
