// Stand-in for the camera maker's native image SDK (P1.ImageSdk): the conversion of a raw image's linear RGB
// data by a ConvertConfig (crop, scale, white balance, exposure, recovery, tone, colour, levels, orientation).
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.PixelFormats;

namespace P1.ImageSdk;

internal sealed class Pipeline
{
    private readonly ConvertConfig _config;
    private readonly Rect _crop;
    private float[] _rgb;
    private int _width, _height;

    public Pipeline(Image<Rgb48> source, ConvertConfig config)
    {
        _config = config;
        var full = new Rect { X = 0, Y = 0, Width = source.Width, Height = source.Height };
        _crop = config.Crop is { Width: > 0, Height: > 0 } c
            ? new Rect { X = Math.Clamp(c.X, 0, source.Width - 1), Y = Math.Clamp(c.Y, 0, source.Height - 1),
                         Width = Math.Min(c.Width, source.Width - Math.Clamp(c.X, 0, source.Width - 1)),
                         Height = Math.Min(c.Height, source.Height - Math.Clamp(c.Y, 0, source.Height - 1)) }
            : full;
        Scale = config.OutputScaleFactor is > 0 ? config.OutputScaleFactor.Value : 1;
        Load(source);
    }

    public double Scale { get; }

    private void Load(Image<Rgb48> source)
    {
        _width = Math.Max(1, (int)Math.Round(_crop.Width * Scale));
        _height = Math.Max(1, (int)Math.Round(_crop.Height * Scale));
        _rgb = new float[_width * _height * 3];
        for (int y = 0; y < _height; y++)
        {
            int sy = _crop.Y + Math.Min(_crop.Height - 1, (int)(y / Scale));
            for (int x = 0; x < _width; x++)
            {
                int sx = _crop.X + Math.Min(_crop.Width - 1, (int)(x / Scale));
                var p = source[sx, sy];
                int i = (y * _width + x) * 3;
                _rgb[i] = p.R / 65535f;
                _rgb[i + 1] = p.G / 65535f;
                _rgb[i + 2] = p.B / 65535f;
            }
        }
    }

    public Dictionary<HistogramStage, Histogram> Run(Dictionary<HistogramStage, int> requested)
    {
        var histograms = new Dictionary<HistogramStage, Histogram>();
        void Stage(HistogramStage stage)
        {
            if (requested.TryGetValue(stage, out int bins))
                histograms[stage] = MakeHistogram(bins);
        }

        Stage(HistogramStage.InputImage);
        Stage(HistogramStage.AfterProjection);
        Stage(HistogramStage.BeforeColorBalance);
        var gains = WhiteBalance();
        float exposure = (float)Math.Pow(2, _config.Exposure) * (_config.Gain > 0 ? _config.Gain : 1);
        if (_config.EnableAutoExposure)
        {
            double mean = _rgb.Average();
            if (mean > 0)
                exposure *= (float)(0.18 / mean);
        }
        Apply(v =>
        {
            for (int c = 0; c < 3; c++)
            {
                float x = v[c] * gains[c] * exposure;
                if (_config.HighlightRecovery > 0 && x > 0.8f)
                    x = 0.8f + (x - 0.8f) / (1 + 4 * _config.HighlightRecovery);
                if (_config.ShadowRecovery > 0 && x < 0.2f)
                    x += (0.2f - x) * 0.5f * _config.ShadowRecovery * x / 0.2f;
                v[c] = x;
            }
        });
        Stage(HistogramStage.BeforeGamma);
        Apply(v => { for (int c = 0; c < 3; c++) v[c] = (float)Math.Pow(Math.Max(v[c], 0), 1 / 2.2); });
        Stage(HistogramStage.BeforeBrightness);
        Apply(v => { for (int c = 0; c < 3; c++) v[c] += _config.Brightness * 0.25f; });
        Stage(HistogramStage.BeforeContrast);
        Apply(v => { for (int c = 0; c < 3; c++) v[c] = (v[c] - 0.5f) * (1 + _config.Contrast) + 0.5f; });
        Stage(HistogramStage.BeforeSaturation);
        Apply(v =>
        {
            float luma = 0.2126f * v[0] + 0.7152f * v[1] + 0.0722f * v[2];
            for (int c = 0; c < 3; c++) v[c] = luma + (v[c] - luma) * (1 + _config.Saturation);
        });
        // In this stub the curve, film-curve, sharpening, colour-management and clamp stages only
        // take histograms of the data as it stands. The config's film curve file, sharpening,
        // clarity, dehazing, noise reduction, ICC profile and geometric correction settings are
        // never applied, whereas the image SDK's conversion applies them to the image.
        Stage(HistogramStage.BeforeCurves);
        Stage(HistogramStage.BeforeFilmCurve);
        Stage(HistogramStage.Sharpening);
        Stage(HistogramStage.BeforeLevels);
        float[] black = [_config.BlackLevel.Red, _config.BlackLevel.Green, _config.BlackLevel.Blue];
        float[] white = [_config.WhiteLevel.Red, _config.WhiteLevel.Green, _config.WhiteLevel.Blue];
        float[] mid = [_config.MidtoneLevel.Red, _config.MidtoneLevel.Green, _config.MidtoneLevel.Blue];
        Apply(v =>
        {
            for (int c = 0; c < 3; c++)
            {
                float range = white[c] - black[c];
                float x = range > 0 ? (v[c] - black[c]) / range : v[c];
                v[c] = mid[c] > 0 ? (float)Math.Pow(Math.Clamp(x, 0, 1), 1 / mid[c]) : x;
            }
        });
        Stage(HistogramStage.ColorManagement);
        Stage(HistogramStage.BeforeClamp);
        Apply(v => { for (int c = 0; c < 3; c++) v[c] = Math.Clamp(v[c], 0, 1); });
        Stage(HistogramStage.OutputImage);
        foreach (var stage in requested.Keys.Where(s => !histograms.ContainsKey(s)))
            histograms[stage] = MakeHistogram(requested[stage]);
        Orient();
        return histograms;
    }

    private float[] WhiteBalance() => _config.WhiteBalanceMode switch
    {
        WhiteBalanceMode.Picked or WhiteBalanceMode.Custom when !_config.WhiteBalanceGain.IsZero =>
            [_config.WhiteBalanceGain.Red, _config.WhiteBalanceGain.Green, _config.WhiteBalanceGain.Blue],
        WhiteBalanceMode.Auto => GreyWorld(),
        WhiteBalanceMode.Daylight => [1.0f, 1, 1.0f],
        WhiteBalanceMode.Tungsten => [0.6f, 1, 1.6f],
        WhiteBalanceMode.Fluorescent => [0.8f, 1, 1.3f],
        WhiteBalanceMode.Flash => [1.05f, 1, 0.95f],
        _ => [1f, 1, 1f]
    };

    private float[] GreyWorld()
    {
        double[] sums = new double[3];
        for (int i = 0; i < _rgb.Length; i++)
            sums[i % 3] += _rgb[i];
        return sums[0] > 0 && sums[2] > 0 ? [(float)(sums[1] / sums[0]), 1, (float)(sums[1] / sums[2])] : [1f, 1, 1f];
    }

    private void Apply(Action<Span<float>> step)
    {
        for (int i = 0; i < _rgb.Length; i += 3)
            step(_rgb.AsSpan(i, 3));
    }

    private Histogram MakeHistogram(int bins)
    {
        bins = Math.Max(bins, 2);
        var channels = new uint[3][];
        for (int c = 0; c < 3; c++)
            channels[c] = new uint[bins];
        for (int i = 0; i < _rgb.Length; i++)
            channels[i % 3][Math.Clamp((int)(_rgb[i] * (bins - 1)), 0, bins - 1)]++;
        return new Histogram(channels);
    }

    private void Orient()
    {
        int turns = _config.Orientation switch
        {
            OrientationMode.Rotate90CW => 1,
            OrientationMode.Rotate180 => 2,
            OrientationMode.Rotate270CW => 3,
            _ => 0
        };
        for (int t = 0; t < turns; t++)
        {
            var turned = new float[_rgb.Length];
            for (int y = 0; y < _height; y++)
                for (int x = 0; x < _width; x++)
                    for (int c = 0; c < 3; c++)
                        turned[(x * _height + (_height - 1 - y)) * 3 + c] = _rgb[(y * _width + x) * 3 + c];
            _rgb = turned;
            (_width, _height) = (_height, _width);
        }
    }

    public BitmapImage ToBitmap()
    {
        bool deep = _config.OutputFormat == BitmapFormat.RGB48;
        byte[] data = new byte[_rgb.Length * (deep ? 2 : 1)];
        for (int i = 0; i < _rgb.Length; i++)
        {
            if (deep)
                BitConverter.TryWriteBytes(data.AsSpan(i * 2), (ushort)Math.Round(_rgb[i] * 65535));
            else
                data[i] = (byte)Math.Round(_rgb[i] * 255);
        }
        return new BitmapImage(_width, _height, _config.OutputFormat, data, _crop);
    }
}
