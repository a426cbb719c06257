// Stand-in for the camera maker's native image SDK (P1.ImageSdk): enums, small value types and the SDK's version.
namespace P1.ImageSdk;

public enum BitmapFormat { RGB24, RGB48, RGB = RGB24 }

public enum OrientationMode
{
    Auto = -1,
    AsShot = -2,
    None = 0,
    Rotate90CW = 90,
    Rotate180 = 180,
    Rotate270CW = 270,
    Rotate90 = Rotate90CW,
    Rotate270 = Rotate270CW
}

public enum WhiteBalanceMode { AsShot, Auto, Daylight, Tungsten, Fluorescent, Flash, Picked, Custom }

public enum LinearPathType { OneChannelAll, OneChannelRed, OneChannelGreen, OneChannelBlue }

public enum DualExposureOutput { DualExposure, ShortExposure, LongExposure }

public enum DistortionParamType { None, Pix4d, DroneApps, Pix4D = Pix4d }

public enum YawReference { Unavailable, True, Magnetic }

public enum HistogramStage
{
    InputImage,
    BayerBlackSubtract,
    BayerDemosaic,
    LensLightFalloff,
    ChromaticAberration,
    NoiseReduction,
    CreateBaseProxy,
    AfterProjection,
    Tetrahedral,
    BeforeColorBalance,
    BeforeBrightness,
    BeforeContrast,
    BeforeSaturation,
    BeforeCurves,
    BeforeFilmCurve,
    LocalToneMapping,
    Clarity2012,
    Sharpening,
    BeforeLevels,
    ColorManagement,
    BeforeGamma,
    BeforeClamp,
    OutputImage
}

/// <summary>An RGB triple: gains, levels or a picked colour.</summary>
public struct Color
{
    public Color(float red, float green, float blue)
    {
        Red = red;
        Green = green;
        Blue = blue;
    }

    public float Red { get; set; }
    public float Green { get; set; }
    public float Blue { get; set; }
    public readonly bool IsZero => Red == 0 && Green == 0 && Blue == 0;
}

public struct Rect
{
    public int X { get; set; }
    public int Y { get; set; }
    public int Width { get; set; }
    public int Height { get; set; }
}

public struct Point2D
{
    public double x;
    public double y;
}

/// <summary>A camera's lens model (photogrammetric parameters).</summary>
public class GeometricCorrection
{
    public double xp, yp, k1, k2, k3, p1, p2, b1, b2, c, h;
    public int orientation;
}

/// <summary>Output settings shared by JPEG and TIFF.</summary>
public class CommonOutputConfig
{
    public double overWriteOutputFocalLength;
    public bool includeMetricCalibration;
    public DistortionParamType includeDistortionParameters = DistortionParamType.None;
    public bool generateNewPreview;
}

public class JpegConfig
{
    public CommonOutputConfig commonConfig = new();
    public int quality = 90;
}

public class TiffConfig
{
    public CommonOutputConfig commonConfig = new();
}

/// <summary>A value with its rational or decimal form, as the metadata holds it.</summary>
public class RationalValue(double value)
{
    public double DecimalValue => value;
}

public class GpsDateTimeComponents
{
    public uint Year, Month, Day;
    public int Hours, Minutes;
    public double Seconds;
    public bool IsGpsTime;
    public bool HasDate => Year > 0 && Month > 0 && Day > 0;
}

public class GpsData
{
    public double LatitudeAsDecimal { get; init; }
    public double LongitudeAsDecimal { get; init; }
    public RationalValue AltitudeMeters { get; init; }
    public GpsDateTimeComponents GpsDateTimeStamp { get; init; }
}

public class ImuData
{
    public RationalValue Roll { get; init; }
    public RationalValue Pitch { get; init; }
    public RationalValue Yaw { get; init; }
    public YawReference YawRef { get; init; }
}

/// <summary>The image SDK's version and processing architecture.</summary>
public static class Sdk
{
    public enum Architecture { kArchCpu, kArchCuda }

    public static Architecture CurrentArchitecture { get; private set; } = Architecture.kArchCpu;

    public static Version GetVersion() => typeof(Sdk).Assembly.GetName().Version ?? new Version(1, 0, 0);
    public static string GetBuildHash() => "simulated";

    /// <summary>This stand-in computes on the CPU only.</summary>
    public static bool IsCudaSupported(out string info)
    {
        info = "this image SDK computes on the CPU";
        return false;
    }

    public static void SetArchitecture(Architecture architecture) =>
        CurrentArchitecture = architecture == Architecture.kArchCuda && !IsCudaSupported(out _) ? Architecture.kArchCpu : architecture;
}
