// Stand-in for the camera maker's native image SDK (P1.ImageSdk): a raw image file (the simulated camera's raw
// format), its metadata and preview, its conversion by a ConvertConfig, histograms, and JPEG/TIFF output through
// ImageSharp.
using System.Runtime.InteropServices;
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.Formats.Jpeg;
using SixLabors.ImageSharp.Formats.Tiff;
using SixLabors.ImageSharp.Metadata.Profiles.Exif;
using SixLabors.ImageSharp.PixelFormats;
using SixLabors.ImageSharp.Processing;

namespace P1.ImageSdk;

/// <summary>Gives the address of a bitmap's pixels for as long as it is not disposed.</summary>
public interface IIntPtrProvidable : IDisposable
{
    IntPtr Ptr { get; }
}

/// <summary>A converted image: RGB rows of <see cref="Stride"/> bytes.</summary>
public interface IBitmapImage : IDisposable
{
    int Width { get; }
    int Height { get; }
    int Stride { get; }
    long ByteSize { get; }
    BitmapFormat Format { get; }
    Rect SourceCrop { get; }
    ReadOnlyMemory<byte> Data { get; }
    IIntPtrProvidable GetIntPtr();
}

/// <summary>An RGB24 or RGB48 bitmap in managed memory.</summary>
public class BitmapImage : IBitmapImage
{
    internal BitmapImage(int width, int height, BitmapFormat format, byte[] data, Rect sourceCrop)
    {
        Width = width;
        Height = height;
        Format = format;
        Bytes = data;
        SourceCrop = sourceCrop;
    }

    internal byte[] Bytes { get; }
    public int Width { get; }
    public int Height { get; }
    public BitmapFormat Format { get; }
    public int Stride => Width * (Format == BitmapFormat.RGB48 ? 6 : 3);
    public long ByteSize => Bytes.LongLength;
    public Rect SourceCrop { get; }
    public ReadOnlyMemory<byte> Data => Bytes;
    public IIntPtrProvidable GetIntPtr() => new PinnedBytes(Bytes);
    public void Dispose() => GC.SuppressFinalize(this);

    private sealed class PinnedBytes(byte[] bytes) : IIntPtrProvidable
    {
        private GCHandle _handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
        public IntPtr Ptr => _handle.AddrOfPinnedObject();
        public void Dispose()
        {
            if (_handle.IsAllocated)
                _handle.Free();
        }
    }
}

/// <summary>Per-channel counts of the pixel levels at one stage of a conversion.</summary>
public class Histogram
{
    private readonly uint[][] _channels;

    internal Histogram(uint[][] channels)
    {
        _channels = channels;
    }

    public int Length => _channels[0].Length;

    /// <summary>The counts of channel 0 (red), 1 (green) or 2 (blue).</summary>
    public int[] GetDataChannel(int channel) => channel >= 0 && channel < _channels.Length ? _channels[channel].Select(c => (int)c).ToArray() : null;
}

/// <summary>A raw image file: its size, metadata, preview and conversion.</summary>
public class RawImage : IDisposable
{
    private readonly Dictionary<HistogramStage, int> _requestedHistograms = [];
    private readonly Dictionary<HistogramStage, Histogram> _histograms = [];

    public RawImage(string fileName)
    {
        FileName = fileName;
        File = RawFile.Read(fileName);
    }

    internal RawFile File { get; }
    public string FileName { get; }
    public int Width => File.Pixels.Width;
    public int Height => File.Pixels.Height;

    public bool TagExists(TagId tagId) => Find(tagId) != null;

    public ImageTag GetTag(TagId tagId) =>
        new(Find(tagId) ?? throw new KeyNotFoundException($"The image has no tag {tagId.DirectoryName}:{tagId.TagName}"));

    private MetaObject Find(TagId tagId) =>
        File.Directories.FirstOrDefault(d => d.Name == tagId.DirectoryName)?.Find(tagId.TagName);

    /// <summary>The position the camera recorded, or null where it recorded none.</summary>
    public GpsData GetGpsData()
    {
        var gps = File.Directories.FirstOrDefault(d => d.Name == "gps");
        if (gps == null)
            return null;
        double Get(string name) => gps.Find(name)?.AsDouble() ?? 0;
        var time = DateTime.UnixEpoch.AddMilliseconds(Get("Time"));
        return new GpsData
        {
            LatitudeAsDecimal = Get("Latitude"), LongitudeAsDecimal = Get("Longitude"), AltitudeMeters = new RationalValue(Get("Altitude")),
            GpsDateTimeStamp = new GpsDateTimeComponents
            {
                Year = (uint)time.Year, Month = (uint)time.Month, Day = (uint)time.Day, Hours = time.Hour, Minutes = time.Minute,
                Seconds = time.Second + time.Millisecond / 1000.0
            }
        };
    }

    /// <summary>The attitude the camera recorded, or null where it recorded none.</summary>
    public ImuData GetImuData()
    {
        var imu = File.Directories.FirstOrDefault(d => d.Name == "imu");
        if (imu == null)
            return null;
        double Get(string name) => imu.Find(name)?.AsDouble() ?? 0;
        return new ImuData { Roll = new(Get("Roll")), Pitch = new(Get("Pitch")), Yaw = new(Get("Yaw")), YawRef = (YawReference)(int)Get("YawRef") };
    }

    public uint? GetGpsEventId() => (uint?)File.Directories.FirstOrDefault(d => d.Name == "gps")?.Find("EventId")?.AsDouble();

    /// <summary>A small RGB24 view of the image as shot.</summary>
    public BitmapImage GetPreview()
    {
        var config = new ConvertConfig();
        config.SetOutputScale(Math.Min(1.0, 320.0 / Math.Max(Width, Height)));
        return (BitmapImage)Convert(config);
    }

    /// <summary>Asks for the histogram of <paramref name="stage"/> with <paramref name="bins"/> levels at the next conversion.</summary>
    public void RequestHistogram(HistogramStage stage, int bins)
    {
        lock (_requestedHistograms)
            _requestedHistograms[stage] = bins;
    }

    /// <summary>The histogram of <paramref name="stage"/> of the last conversion, where it was asked for.</summary>
    public void GetHistogramStage(ref Histogram histogram, HistogramStage stage)
    {
        lock (_requestedHistograms)
            histogram = _histograms.GetValueOrDefault(stage);
    }

    public IBitmapImage Convert(ConvertConfig config)
    {
        double focalLength = 0;
        return Convert(config, ref focalLength);
    }

    public IBitmapImage Convert(ConvertConfig config, ref float outputFocalLength)
    {
        double focalLength = outputFocalLength;
        var result = Convert(config, ref focalLength);
        outputFocalLength = (float)focalLength;
        return result;
    }

    /// <summary>Converts the image by <paramref name="config"/>; <paramref name="outputFocalLength"/> is the focal length of the output, after scaling.</summary>
    public IBitmapImage Convert(ConvertConfig config, ref double outputFocalLength)
    {
        var pipeline = new Pipeline(File.Pixels, config);
        Dictionary<HistogramStage, int> requested;
        lock (_requestedHistograms)
            requested = new(_requestedHistograms);
        var histograms = pipeline.Run(requested);
        lock (_requestedHistograms)
        {
            foreach (var (stage, histogram) in histograms)
                _histograms[stage] = histogram;
        }
        double focal = TagExists(TagId.FocalLength) ? GetTag(TagId.FocalLength).DoubleValue : 0;
        outputFocalLength = focal * pipeline.Scale;
        return pipeline.ToBitmap();
    }

    /// <summary>The white balance gains that make the pixels around <paramref name="point"/> grey.</summary>
    public Color PickWhiteBalanceGain(ConvertConfig config, Point2D point, int radius)
    {
        double r = 0, g = 0, b = 0;
        int cx = (int)point.x, cy = (int)point.y;
        for (int y = Math.Max(0, cy - radius); y <= Math.Min(Height - 1, cy + radius); y++)
        {
            for (int x = Math.Max(0, cx - radius); x <= Math.Min(Width - 1, cx + radius); x++)
            {
                var p = File.Pixels[x, y];
                r += p.R; g += p.G; b += p.B;
            }
        }
        if (r <= 0 || g <= 0 || b <= 0)
            return new Color(1, 1, 1);
        return new Color((float)(g / r), 1, (float)(g / b));
    }

    public void WriteAsJpeg(string fileName, IBitmapImage bitmap, JpegConfig config)
    {
        using var image = ToImageSharp(bitmap, config.commonConfig);
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)));
        image.SaveAsJpeg(fileName, new JpegEncoder { Quality = Math.Clamp(config.quality, 1, 100) });
    }

    public void WriteAsTiff(string fileName, IBitmapImage bitmap, TiffConfig config)
    {
        using var image = ToImageSharp(bitmap, config.commonConfig);
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)));
        image.SaveAsTiff(fileName, new TiffEncoder
        {
            BitsPerPixel = bitmap.Format == BitmapFormat.RGB48 ? TiffBitsPerPixel.Bit48 : TiffBitsPerPixel.Bit24
        });
    }

    private Image ToImageSharp(IBitmapImage bitmap, CommonOutputConfig common)
    {
        byte[] data = bitmap.Data.ToArray();
        Image image = bitmap.Format == BitmapFormat.RGB48
            ? Image.LoadPixelData<Rgb48>(MemoryMarshal.Cast<byte, Rgb48>(data), bitmap.Width, bitmap.Height)
            : Image.LoadPixelData<Rgb24>(data, bitmap.Width, bitmap.Height);

        var exif = new ExifProfile();
        if (TagExists(TagId.Model))
            exif.SetValue(ExifTag.Model, GetTag(TagId.Model).StringValue);
        if (TagExists(TagId.SerialNumber))
            exif.SetValue(ExifTag.SerialNumber, GetTag(TagId.SerialNumber).StringValue);
        if (TagExists(TagId.ImageUniqueId))
            exif.SetValue(ExifTag.ImageUniqueID, GetTag(TagId.ImageUniqueId).StringValue);
        if (TagExists(TagId.IsoSpeedRatings))
            exif.SetValue(ExifTag.ISOSpeedRatings, [(ushort)GetTag(TagId.IsoSpeedRatings).IntValue]);
        double focal = common.overWriteOutputFocalLength > 0 ? common.overWriteOutputFocalLength
            : TagExists(TagId.FocalLength) ? GetTag(TagId.FocalLength).DoubleValue : 0;
        if (focal > 0)
            exif.SetValue(ExifTag.FocalLength, new Rational(focal));
        image.Metadata.ExifProfile = exif;
        return image;
    }

    public void Dispose()
    {
        File.Pixels.Dispose();
        GC.SuppressFinalize(this);
    }
}
