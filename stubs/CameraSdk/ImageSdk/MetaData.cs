// Stand-in for the camera maker's native image SDK (P1.ImageSdk): the metadata of a raw image, as directories
// (IFDs) of typed tags, reached by tag id or by "directory:tag" path.
using System.Buffers.Binary;
using System.Text;

namespace P1.ImageSdk;

/// <summary>Type codes of metadata values (as in TIFF, with Blob for raw bytes).</summary>
public static class MetaData
{
    public const int TypeByte = 1;
    public const int TypeASCII = 2;
    public const int TypeShort = 3;
    public const int TypeLong = 4;
    public const int TypeRational = 5;
    public const int TypeSByte = 6;
    public const int TypeBlob = 7;
    public const int TypeSShort = 8;
    public const int TypeSLong = 9;
    public const int TypeSRational = 10;
    public const int TypeFloat = 11;
    public const int TypeDouble = 12;
    public const int TypeIFD = 13;
}

public enum TagType { Exif, RawCapture, Gps, Ixdevik }

public enum ImageTagCategory { Unknown, Camera, Capture, Lens, Position }

/// <summary>A tag of a directory, by number.</summary>
public class TagId(TagType type, uint id, ImageTagCategory category = ImageTagCategory.Unknown)
{
    public TagType Type { get; } = type;
    public uint Id { get; } = id;
    public ImageTagCategory Category { get; } = category;

    public static readonly TagId Model = new(TagType.Exif, 0x0110, ImageTagCategory.Camera);
    public static readonly TagId Orientation = new(TagType.Exif, 0x0112, ImageTagCategory.Capture);
    public static readonly TagId XmpPacket = new(TagType.Exif, 0x02BC);
    public static readonly TagId FNumber = new(TagType.Exif, 0x829D, ImageTagCategory.Capture);
    public static readonly TagId IsoSpeedRatings = new(TagType.Exif, 0x8827, ImageTagCategory.Capture);
    public static readonly TagId ShutterSpeedValue = new(TagType.Exif, 0x9201, ImageTagCategory.Capture);
    public static readonly TagId ApertureValue = new(TagType.Exif, 0x9202, ImageTagCategory.Capture);
    public static readonly TagId ExposureBias = new(TagType.Exif, 0x9204, ImageTagCategory.Capture);
    public static readonly TagId FocalLength = new(TagType.Exif, 0x920A, ImageTagCategory.Lens);
    public static readonly TagId ImageUniqueId = new(TagType.Exif, 0xA420, ImageTagCategory.Capture);
    public static readonly TagId SerialNumber = new(TagType.Exif, 0xA431, ImageTagCategory.Camera);
    public static readonly TagId LensName = new(TagType.Exif, 0xA434, ImageTagCategory.Lens);

    internal string DirectoryName => Type.ToString().ToLowerInvariant();
    internal string TagName => $"0x{Id:X4}";
}

/// <summary>One metadata value: its type code and bytes (little endian).</summary>
public class MetaObject
{
    internal MetaObject(int type, byte[] data, int count)
    {
        Type = type;
        Bytes = data ?? [];
        Count = count;
    }

    internal int Type { get; }
    internal byte[] Bytes { get; }
    internal int Count { get; }

    /// <summary>The type code (see <see cref="MetaData"/>).</summary>
    public new int GetType() => Type;
    public int GetCount() => Count;
    public bool IsValid() => Bytes.Length > 0 || Type == MetaData.TypeASCII;

    public byte GetUByte(ref bool error) => Read(1, ref error) ? Bytes[0] : (byte)0;
    public sbyte GetSByte(ref bool error) => Read(1, ref error) ? (sbyte)Bytes[0] : (sbyte)0;
    public ushort GetUWord(ref bool error) => Read(2, ref error) ? BinaryPrimitives.ReadUInt16LittleEndian(Bytes) : (ushort)0;
    public short GetSWord(ref bool error) => Read(2, ref error) ? BinaryPrimitives.ReadInt16LittleEndian(Bytes) : (short)0;
    public uint GetULong(ref bool error) => Read(4, ref error) ? BinaryPrimitives.ReadUInt32LittleEndian(Bytes) : 0;
    public int GetSLong(ref bool error) => Read(4, ref error) ? BinaryPrimitives.ReadInt32LittleEndian(Bytes) : 0;
    public float GetFloat(ref bool error) => Read(4, ref error) ? BinaryPrimitives.ReadSingleLittleEndian(Bytes) : 0;
    public double GetDouble(ref bool error) => Read(8, ref error) ? BinaryPrimitives.ReadDoubleLittleEndian(Bytes) : 0;
    public string GetString(ref bool error) { error = false; return Encoding.UTF8.GetString(Bytes); }
    public byte[] GetUBytes(ref bool error) { error = false; return [.. Bytes]; }

    public (uint nom, uint denom) GetURational(ref bool error) =>
        Read(8, ref error) ? (BinaryPrimitives.ReadUInt32LittleEndian(Bytes), BinaryPrimitives.ReadUInt32LittleEndian(Bytes.AsSpan(4))) : (0u, 0u);

    public (int nom, int denom) GetSRational(ref bool error) =>
        Read(8, ref error) ? (BinaryPrimitives.ReadInt32LittleEndian(Bytes), BinaryPrimitives.ReadInt32LittleEndian(Bytes.AsSpan(4))) : (0, 0);

    private bool Read(int size, ref bool error)
    {
        error = Bytes.Length < size;
        return !error;
    }

    /// <summary>The value as a number, whatever its numeric type.</summary>
    internal double AsDouble()
    {
        bool error = false;
        return Type switch
        {
            MetaData.TypeByte => GetUByte(ref error),
            MetaData.TypeSByte => GetSByte(ref error),
            MetaData.TypeShort => GetUWord(ref error),
            MetaData.TypeSShort => GetSWord(ref error),
            MetaData.TypeLong => GetULong(ref error),
            MetaData.TypeSLong => GetSLong(ref error),
            MetaData.TypeFloat => GetFloat(ref error),
            MetaData.TypeDouble => GetDouble(ref error),
            MetaData.TypeRational => GetURational(ref error) is var r && r.denom != 0 ? (double)r.nom / r.denom : 0,
            MetaData.TypeSRational => GetSRational(ref error) is var s && s.denom != 0 ? (double)s.nom / s.denom : 0,
            MetaData.TypeASCII => double.TryParse(GetString(ref error), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double d) ? d : 0,
            _ => 0
        };
    }

    /// <summary>The value as text; a blob as hex bytes, at most <paramref name="maxBytesInBlob"/> of them (0: all).</summary>
    public string GetTagValueAsString(string errorString = "error", uint maxBytesInBlob = 0)
    {
        bool error = false;
        string text = Type switch
        {
            MetaData.TypeASCII => GetString(ref error).TrimEnd('\0'),
            MetaData.TypeBlob => Convert.ToHexString(maxBytesInBlob > 0 && Bytes.Length > maxBytesInBlob ? Bytes[..(int)maxBytesInBlob] : Bytes),
            MetaData.TypeRational => GetURational(ref error) is var r ? $"{r.nom}/{r.denom}" : null,
            MetaData.TypeSRational => GetSRational(ref error) is var s ? $"{s.nom}/{s.denom}" : null,
            MetaData.TypeIFD => string.Empty,
            _ => AsDouble().ToString(System.Globalization.CultureInfo.InvariantCulture)
        };
        return error ? errorString : text;
    }

    public string GetTagTypeAsString() => Type switch
    {
        MetaData.TypeByte => "Byte",
        MetaData.TypeASCII => "ASCII",
        MetaData.TypeShort => "Short",
        MetaData.TypeLong => "Long",
        MetaData.TypeRational => "Rational",
        MetaData.TypeSByte => "SByte",
        MetaData.TypeBlob => "Blob",
        MetaData.TypeSShort => "SShort",
        MetaData.TypeSLong => "SLong",
        MetaData.TypeSRational => "SRational",
        MetaData.TypeFloat => "Float",
        MetaData.TypeDouble => "Double",
        MetaData.TypeIFD => "IFD",
        _ => $"Type {Type}"
    };

    internal static MetaObject FromDouble(double value) => new(MetaData.TypeDouble, BitConverter.GetBytes(value), 1);
    internal static MetaObject FromString(string value) => new(MetaData.TypeASCII, Encoding.UTF8.GetBytes(value ?? string.Empty), (value ?? string.Empty).Length);
    internal static MetaObject FromULong(uint value) => new(MetaData.TypeLong, BitConverter.GetBytes(value), 1);
    internal static MetaObject FromShort(ushort value) => new(MetaData.TypeShort, BitConverter.GetBytes(value), 1);
    internal static MetaObject FromBlob(byte[] value) => new(MetaData.TypeBlob, value, value.Length);
}

/// <summary>A tag read by <see cref="TagId"/>, with its value in the usual forms.</summary>
public class ImageTag
{
    private readonly MetaObject _value;

    internal ImageTag(MetaObject value)
    {
        _value = value;
    }

    public byte[] Data => [.. _value.Bytes];
    public string StringValue { get { bool e = false; return _value.Type == MetaData.TypeASCII ? _value.GetString(ref e) : _value.AsDouble().ToString(System.Globalization.CultureInfo.InvariantCulture); } }
    public int IntValue => (int)_value.AsDouble();
    public uint UIntValue => (uint)_value.AsDouble();
    public double DoubleValue => _value.AsDouble();
}

/// <summary>A directory of tags, with its sub-directories.</summary>
internal class MetaDirectory
{
    public string Name { get; set; }
    public List<(string Name, MetaObject Value)> Tags { get; } = [];
    public List<MetaDirectory> Children { get; } = [];

    public MetaObject Find(string tagName) => Tags.FirstOrDefault(t => t.Name.Equals(tagName, StringComparison.OrdinalIgnoreCase)).Value;

    public void Set(string tagName, MetaObject value)
    {
        Tags.RemoveAll(t => t.Name.Equals(tagName, StringComparison.OrdinalIgnoreCase));
        Tags.Add((tagName, value));
    }
}

/// <summary>The metadata of a raw image, by "directory:tag" path (e.g. "ixdevik:0x0503").</summary>
public class MetaDataBase
{
    private readonly List<MetaDirectory> _directories;

    public MetaDataBase(RawImage image)
    {
        _directories = image.File.Directories;
    }

    public bool Exist(string path) => Find(path) != null;

    public MetaObject GetObject(string path) => Find(path) ?? throw new KeyNotFoundException($"No metadata tag {path}");

    public MetaListIterator GetIterator() => new(_directories);

    private MetaObject Find(string path)
    {
        int split = path.LastIndexOf(':');
        if (split < 0)
            return null;
        string directory = path[..split], tag = path[(split + 1)..];
        return _directories.FirstOrDefault(d => d.Name.Equals(directory, StringComparison.OrdinalIgnoreCase))?.Find(tag);
    }
}

/// <summary>Walks a list of directories.</summary>
public class MetaListIterator
{
    private readonly List<MetaDirectory> _directories;
    private int _index;

    internal MetaListIterator(List<MetaDirectory> directories)
    {
        _directories = directories;
    }

    public void Begin() => _index = 0;
    public bool IsLast() => _index >= _directories.Count;
    public void Next() => _index++;
    public string GetName() => _directories[_index].Name;
    public MetaListIterator GetListIterator() => new(_directories[_index].Children);
    public MetaDataIterator GetMetaDataIterator() => new(_directories[_index].Tags);
}

/// <summary>Walks the tags of a directory.</summary>
public class MetaDataIterator
{
    private readonly List<(string Name, MetaObject Value)> _tags;
    private int _index;

    internal MetaDataIterator(List<(string Name, MetaObject Value)> tags)
    {
        _tags = tags;
    }

    public void Begin() => _index = 0;
    public bool IsLast() => _index >= _tags.Count;
    public void Next() => _index++;
    public string GetName() => _tags[_index].Name;
    public MetaObject GetObject() => _tags[_index].Value;
}
