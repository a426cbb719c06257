// Stand-in for the camera maker's native image SDK (P1.ImageSdk): the settings of a raw conversion.
using System.Text.Json;
using System.Text.Json.Serialization;

namespace P1.ImageSdk;

/// <summary>The limits and default of one conversion setting.</summary>
public class ConvertRange<T>(T minValue, T maxValue, T? defaultValue) where T : struct
{
    public T MinValue { get; } = minValue;
    public T MaxValue { get; } = maxValue;
    public T? DefaultValue { get; } = defaultValue;
}

/// <summary>Local contrast: the method and its factor.</summary>
public class ClaritySetting
{
    public int Method { get; set; }
    public float Factor { get; set; }
}

/// <summary>How a raw image is converted: exposure, colour, detail, geometry and output.</summary>
public class ConvertConfig
{
    public static readonly ConvertRange<float> ExposureRange = new(-5, 5, 0);
    public static readonly ConvertRange<float> BrightnessRange = new(-1, 1, 0);
    public static readonly ConvertRange<float> ContrastRange = new(-1, 1, 0);
    public static readonly ConvertRange<float> SaturationRange = new(-1, 1, 0);
    public static readonly ConvertRange<float> HighlightRecoveryRange = new(0, 1, 0);
    public static readonly ConvertRange<float> ShadowRecoveryRange = new(0, 1, 0);
    public static readonly ConvertRange<float> AerialDehazingAmountRange = new(0, 1, 0);
    public static readonly ConvertRange<float> ClarityFactorRange = new(-1, 1, 0);
    public static readonly ConvertRange<int> ClarityMethodRange = new(0, 3, 0);
    public static readonly ConvertRange<float> SharpeningAmountRange = new(0, 5, 1);
    public static readonly ConvertRange<float> SharpeningRadiusRange = new(0.1f, 5, 1);
    public static readonly ConvertRange<float> SharpeningThresholdRange = new(0, 1, 0);
    public static readonly ConvertRange<float> ColorNoiseReductionAmountRange = new(0, 1, 0.5f);
    public static readonly ConvertRange<float> LuminanceNoiseReductionAmountRange = new(0, 1, 0);
    public static readonly ConvertRange<float> HaloSuppressionAmountRange = new(0, 1, 0);
    public static readonly ConvertRange<float> BlackLevelRange = new(0, 1, 0);
    public static readonly ConvertRange<float> MidtoneLevelRange = new(0.1f, 10, 1);
    public static readonly ConvertRange<float> WhiteLevelRange = new(0, 1, 1);

    public float Exposure { get; set; }
    public float Brightness { get; set; }
    public float Contrast { get; set; }
    public float Saturation { get; set; }
    public float Gain { get; set; } = 1;
    public float HighlightRecovery { get; set; }
    public float ShadowRecovery { get; set; }
    public float AerialDehazingAmount { get; set; }
    public ClaritySetting Clarity { get; set; } = new();
    public bool SharpeningEnabled { get; set; }
    public float SharpeningAmount { get; set; } = 1;
    public float SharpeningRadius { get; set; } = 1;
    public float SharpeningThreshold { get; set; }
    public float ColorNoiseReductionAmount { get; set; } = 0.5f;
    public float LuminanceNoiseReductionAmount { get; set; }
    public float HaloSuppressionAmount { get; set; }
    public bool NoiseReductionSinglePixel { get; set; }
    public bool ColorAntiAliasingEnabled { get; set; }
    public bool ChromaticAberrationCorrectionEnabled { get; set; }
    public bool LightFalloffCorrectionEnabled { get; set; } = true;
    public bool GeometricCorrectionEnabled { get; set; }
    public bool GeometricCorrectionCompensationEnabled { get; set; }
    public GeometricCorrection GeometricCorrection { get; set; }
    public bool EnableLinearPath { get; set; }
    public LinearPathType LinearPathType { get; set; }
    public bool EnableAutoExposure { get; set; }
    public DualExposureOutput DualExposureOutput { get; set; }
    public WhiteBalanceMode WhiteBalanceMode { get; set; } = WhiteBalanceMode.AsShot;
    public Color WhiteBalanceGain { get; set; }
    public Color BlackLevel { get; set; } = new(0, 0, 0);
    public Color MidtoneLevel { get; set; } = new(1, 1, 1);
    public Color WhiteLevel { get; set; } = new(1, 1, 1);
    public OrientationMode Orientation { get; set; } = OrientationMode.AsShot;
    /// <summary>The output size relative to the image; null: full size.</summary>
    public double? OutputScaleFactor { get; set; }
    public BitmapFormat OutputFormat { get; set; } = BitmapFormat.RGB24;
    public Rect? Crop { get; set; }
    public string IccProfileFileName { get; set; } = string.Empty;
    public string FilmCurveFileName { get; set; } = string.Empty;

    public void SetOutputScale(double scale) => OutputScaleFactor = scale;
    public void ResetOutputScaling() => OutputScaleFactor = null;
    public void SetOutputFormat(BitmapFormat format) => OutputFormat = format;
    public void SetCrop(double x, double y, double width, double height) =>
        Crop = new Rect { X = (int)x, Y = (int)y, Width = (int)width, Height = (int)height };
    public void ResetCrop() => Crop = null;
    public void SetOrientation(OrientationMode orientation) => Orientation = orientation;
    public void SetGeometricCorrectionEnabled(bool enabled) => GeometricCorrectionEnabled = enabled;
    public void SetIccProfile(string fileName) => IccProfileFileName = fileName ?? string.Empty;
    public void SetFilmCurve(string fileName) => FilmCurveFileName = fileName ?? string.Empty;
    /// <summary>Dehazing: its amount, the size of the haze estimate (in pixels, halved per step) and its strength.</summary>
    public void SetAerialDehazing(float amount, int scaleSteps, float strength)
    {
        AerialDehazingAmount = amount * strength;
        AerialDehazingScaleSteps = scaleSteps;
    }

    public int AerialDehazingScaleSteps { get; set; } = 2;

    public void SetClarity(int method, float factor) => Clarity = new ClaritySetting { Method = method, Factor = factor };

    /// <summary>Sharpening: its amount, the edge sensitivity (radius), the blur width and the noise it leaves alone (threshold).</summary>
    public void SetSharpening(float sharpenAmount, float edgeSensitivity, float blurWidth, float noiseReduction)
    {
        SharpeningEnabled = sharpenAmount > 0;
        SharpeningAmount = sharpenAmount;
        SharpeningRadius = edgeSensitivity * blurWidth;
        SharpeningThreshold = noiseReduction;
    }

    private static readonly JsonSerializerOptions JsonOptions = new() { IncludeFields = true, Converters = { new JsonStringEnumConverter() } };

    public ConvertConfig Clone() => Deserialize(Serialize());

    public string Serialize() => JsonSerializer.Serialize(this, JsonOptions);

    public static ConvertConfig Deserialize(string text) =>
        string.IsNullOrEmpty(text) ? new ConvertConfig() : JsonSerializer.Deserialize<ConvertConfig>(text, JsonOptions);
}
