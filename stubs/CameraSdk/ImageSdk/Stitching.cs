// Stand-in for the camera maker's native image SDK (P1.ImageSdk): stitching two side-by-side images into one, and
// stacking an infrared image onto an RGB image.
namespace P1.ImageSdk;

public enum StitcherResult { OK, NO_MATCHING_PAIRS_FOUND, FAILED }

public enum StackerResult { OK, FAILED }

public class StitchingMetrics
{
    public double OverlapPixels;
}

/// <summary>Joins a left and a right image edge to edge (the simulated camera pair has no overlap).</summary>
public class Stitching : IDisposable
{
    private byte[] _fineCalibration;
    private StitcherResult _lastResult = StitcherResult.OK;

    public void SetFineCalibration(byte[] calibration) => _fineCalibration = calibration;
    public byte[] GetFineCalibration() => _fineCalibration ?? [];
    public StitcherResult GetLastResult() => _lastResult;

    public IBitmapImage DoStitching(RawImage leftRaw, IBitmapImage left, RawImage rightRaw, IBitmapImage right,
        ref StitchingMetrics metrics, ref double outputFocalLength)
    {
        if (left.Format != right.Format || left.Height != right.Height)
        {
            _lastResult = StitcherResult.NO_MATCHING_PAIRS_FOUND;
            return null;
        }
        int bytesPerPixel = left.Stride / left.Width;
        int width = left.Width + right.Width;
        byte[] data = new byte[width * left.Height * bytesPerPixel];
        for (int y = 0; y < left.Height; y++)
        {
            left.Data.Span.Slice(y * left.Stride, left.Stride).CopyTo(data.AsSpan(y * width * bytesPerPixel));
            right.Data.Span.Slice(y * right.Stride, right.Stride).CopyTo(data.AsSpan(y * width * bytesPerPixel + left.Stride));
        }
        metrics ??= new StitchingMetrics();
        metrics.OverlapPixels = 0;
        _fineCalibration = BitConverter.GetBytes(left.Width);
        _lastResult = StitcherResult.OK;
        return new BitmapImage(width, left.Height, left.Format, data, new Rect { Width = width, Height = left.Height });
    }

    public void Dispose() => GC.SuppressFinalize(this);
}

/// <summary>What a stacking makes: which images, and the images.</summary>
public class StackingOutput
{
    public bool hasIrgBitmap;
    public bool hasRgbiBitmap;
    public bool hasNdviBitmap;
    public IBitmapImage irgBitmap;
    public IBitmapImage rgbiBitmap;
    public IBitmapImage ndviBitmap;
}

/// <summary>Puts an infrared image beside the RGB image's channels (RGBI: the infrared as a fourth, grey, band shown in place of blue).</summary>
public class Stacking
{
    private StackerResult _lastResult = StackerResult.OK;

    public StackerResult GetLastResult() => _lastResult;

    public void DoStacking(IBitmapImage rgb, GeometricCorrection rgbCorrection, IBitmapImage infrared, GeometricCorrection infraredCorrection, StackingOutput output)
    {
        if (rgb == null || infrared == null || rgb.Format != BitmapFormat.RGB24 || infrared.Format != BitmapFormat.RGB24)
        {
            _lastResult = StackerResult.FAILED;
            return;
        }
        int width = Math.Min(rgb.Width, infrared.Width), height = Math.Min(rgb.Height, infrared.Height);
        byte[] irg = new byte[width * height * 3];
        for (int y = 0; y < height; y++)
        {
            for (int x = 0; x < width; x++)
            {
                var c = rgb.Data.Span.Slice(y * rgb.Stride + x * 3, 3);
                var ir = infrared.Data.Span.Slice(y * infrared.Stride + x * 3, 3);
                int o = (y * width + x) * 3;
                irg[o] = (byte)((ir[0] + ir[1] + ir[2]) / 3);
                irg[o + 1] = c[0];
                irg[o + 2] = c[1];
            }
        }
        var stacked = new BitmapImage(width, height, BitmapFormat.RGB24, irg, new Rect { Width = width, Height = height });
        if (output.hasIrgBitmap) output.irgBitmap = stacked;
        if (output.hasRgbiBitmap) output.rgbiBitmap = stacked;
        _lastResult = StackerResult.OK;
    }
}
