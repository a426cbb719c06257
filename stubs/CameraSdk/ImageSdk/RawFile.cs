// Stand-in for the camera maker's raw image format (IIQ): here a plain container of a header, the metadata
// directories as JSON and the sensor's RGB data as a 16-bit PNG.
using System.Buffers.Binary;
using System.Text;
using System.Text.Json;
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.PixelFormats;

namespace P1.ImageSdk;

/// <summary>What the simulated camera records with a capture.</summary>
public class SimulatedCapture
{
    public string Serial { get; init; }
    public string Model { get; init; }
    public uint CaptureNumber { get; init; }
    public double Iso { get; init; }
    public double ShutterSeconds { get; init; }
    public double Aperture { get; init; }
    public double FocalLength { get; init; }
    public DateTime Time { get; init; }
    public string Firmware { get; init; }
    public int Width { get; init; } = 600;
    public int Height { get; init; } = 400;
}

internal class RawFile
{
    private static readonly byte[] Magic = "P1SIMRAW"u8.ToArray();

    public List<MetaDirectory> Directories { get; init; } = [];
    public Image<Rgb48> Pixels { get; init; }

    private record TagJson(string Name, int Type, int Count, string Data);
    private record DirectoryJson(string Name, List<TagJson> Tags, List<DirectoryJson> Children);

    public static bool IsRawFile(byte[] head) => head.Length >= Magic.Length && head.AsSpan(0, Magic.Length).SequenceEqual(Magic);

    public static RawFile Read(string path)
    {
        byte[] bytes = File.ReadAllBytes(path);
        if (!IsRawFile(bytes))
            throw new InvalidDataException($"{path} is no raw image");
        int offset = Magic.Length;
        int jsonLength = BinaryPrimitives.ReadInt32LittleEndian(bytes.AsSpan(offset));
        offset += 4;
        var directories = JsonSerializer.Deserialize<List<DirectoryJson>>(Encoding.UTF8.GetString(bytes, offset, jsonLength));
        offset += jsonLength;
        var pixels = Image.Load<Rgb48>(bytes.AsSpan(offset));
        return new RawFile { Directories = directories.Select(FromJson).ToList(), Pixels = pixels };
    }

    public byte[] ToBytes()
    {
        using var stream = new MemoryStream();
        stream.Write(Magic);
        byte[] json = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(Directories.Select(ToJson).ToList()));
        Span<byte> length = stackalloc byte[4];
        BinaryPrimitives.WriteInt32LittleEndian(length, json.Length);
        stream.Write(length);
        stream.Write(json);
        Pixels.SaveAsPng(stream);
        return stream.ToArray();
    }

    private static DirectoryJson ToJson(MetaDirectory d) =>
        new(d.Name, d.Tags.Select(t => new TagJson(t.Name, t.Value.GetType(), t.Value.GetCount(), Convert.ToBase64String(t.Value.Bytes))).ToList(),
            d.Children.Select(ToJson).ToList());

    private static MetaDirectory FromJson(DirectoryJson j)
    {
        var directory = new MetaDirectory { Name = j.Name };
        directory.Tags.AddRange(j.Tags.Select(t => (t.Name, new MetaObject(t.Type, Convert.FromBase64String(t.Data), t.Count))));
        directory.Children.AddRange(j.Children.Select(FromJson));
        return directory;
    }

    /// <summary>A raw image of a test scene, as exposure, ISO and aperture make it, with the capture's metadata.</summary>
    public static byte[] CreateSimulatedCapture(SimulatedCapture capture)
    {
        // Scene brightness relative to a normal exposure (ISO 100, 1/1000 s, f/5.6).
        double exposure = capture.Iso / 100.0 * (capture.ShutterSeconds / 0.001) * Math.Pow(5.6 / Math.Max(capture.Aperture, 0.1), 2);
        var pixels = new Image<Rgb48>(capture.Width, capture.Height);
        for (int y = 0; y < capture.Height; y++)
        {
            for (int x = 0; x < capture.Width; x++)
            {
                double u = (double)x / capture.Width, v = (double)y / capture.Height;
                double sky = v < 0.4 ? 1 : 0;
                double r = 0.18 * (0.6 + 0.8 * u) * (1 - sky) + 0.35 * sky;
                double g = 0.18 * (0.9 + 0.4 * v) * (1 - sky) + 0.45 * sky;
                double b = 0.12 * (1 - sky) + 0.65 * sky;
                pixels[x, y] = new Rgb48(Level(r * exposure), Level(g * exposure), Level(b * exposure));
            }
        }

        string uniqueId = $"0x{capture.CaptureNumber:X16}";
        var exif = new MetaDirectory { Name = "exif" };
        exif.Set(TagId.Model.TagName, MetaObject.FromString(capture.Model));
        exif.Set(TagId.SerialNumber.TagName, MetaObject.FromString(capture.Serial));
        exif.Set(TagId.ImageUniqueId.TagName, MetaObject.FromString(uniqueId));
        exif.Set(TagId.IsoSpeedRatings.TagName, MetaObject.FromShort((ushort)capture.Iso));
        // EXIF defines FNumber as an unsigned rational, and FocalLength below as well. This stub
        // stores both as doubles, which AsDouble still reads back as the same number.
        exif.Set(TagId.FNumber.TagName, MetaObject.FromDouble(capture.Aperture));
        // EXIF defines 0x9201 as an APEX value in a signed rational: minus the base-2 log of the
        // exposure time. This stub stores the exposure time itself, in seconds, as a double.
        exif.Set(TagId.ShutterSpeedValue.TagName, MetaObject.FromDouble(capture.ShutterSeconds));
        exif.Set(TagId.ExposureBias.TagName, MetaObject.FromDouble(0));
        exif.Set(TagId.FocalLength.TagName, MetaObject.FromDouble(capture.FocalLength));
        // EXIF defines orientation values 1 (normal) to 8. This stub writes 0.
        exif.Set(TagId.Orientation.TagName, MetaObject.FromShort(0));
        exif.Set(TagId.LensName.TagName, MetaObject.FromString($"Simulated {capture.FocalLength:0}mm"));
        exif.Set("0x9003", MetaObject.FromString(capture.Time.ToString("yyyy:MM:dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)));
        var rawCapture = new MetaDirectory { Name = "rawcapture" };
        rawCapture.Set("0x0112", MetaObject.FromULong((uint)(capture.Time.TimeOfDay.TotalMilliseconds)));
        rawCapture.Set("0x022F", MetaObject.FromBlob(BitConverter.GetBytes(4.6f)));
        var position = new MetaDirectory { Name = "ixdevik" };
        position.Set("0x0503", MetaObject.FromBlob(BitConverter.GetBytes((ulong)(capture.Time - DateTime.UnixEpoch).TotalMilliseconds)));
        var firmware = new MetaDirectory { Name = "firmware" };
        firmware.Set("Version", MetaObject.FromString(capture.Firmware));
        exif.Children.Add(firmware);

        return new RawFile { Directories = [exif, rawCapture, position], Pixels = pixels }.ToBytes();

        static ushort Level(double value) => (ushort)Math.Clamp(value * 65535, 0, 65535);
    }
}
