// Stand-in for the camera maker's native camera SDK (P1.CameraSdk): the value types, enums and errors of its
// camera/property/notification API, as the camera program calls them.
namespace P1.CameraSdk;

public enum TetherConnection { kUnknown, kUsb10, kUsb20, kUsb30, kTcpIp }

public enum ErrorCode
{
    Ok = 0,
    CameraNotFound,
    CameraNotOpen,
    PropertyNotFound,
    PropertyReadOnly,
    InvalidValue,
    OperationCanceled,
    FileNotFound,
    NotSupported
}

/// <summary>An error of the SDK, with its code and text.</summary>
public class SdkException : Exception
{
    public SdkException(ErrorCode errorCode, string message) : base(message)
    {
        ErrorCode = errorCode;
    }

    public ErrorCode ErrorCode { get; }
    public string ErrorMessage => Message;
}

/// <summary>A camera the SDK has found: its name, serial number, address and connection.</summary>
public class CameraDescriptor
{
    public string Name { get; init; }
    public string SerialNum { get; init; }
    public string IPv4 { get; init; }
    public TetherConnection Connection { get; init; }
    public bool IsOpen { get; init; }

    public override string ToString() => $"{Name} {SerialNum} {(Connection == TetherConnection.kTcpIp ? IPv4 : Connection.ToString())}";
}

public enum PropertyType
{
    None = 0,
    Unsupported,
    Bool,
    Switch,
    Int32,
    UInt32,
    Int64,
    UInt64,
    Float,
    String,
    Blob,
    Point,
    Size,
    Rect,
    Rotation,
    PropInt32 = Int32,
    PropUInt32 = UInt32,
    PropInt64 = Int64,
    PropUInt64 = UInt64,
    PropDouble = Float,
    kBool = Bool
}

public enum PropertyUserLevel
{
    Undefined = 0,
    Beginner,
    Expert,
    Process,
    SDKEngineer,
    SDKInternal
}

/// <summary>Property ids the camera program names.</summary>
public enum CameraProperty : uint
{
    ForwardHwTrigger = 271,
    Focus_Target_Encoder = 1032,
    Focus_Target_Distance = 1033,
    Focus_Current_Encoder = 1034,
    Focus_Current_Distance = 1035,
    ReadyForCapture = 1201
}

/// <summary>A property value: integer, floating point or text, as its type says.</summary>
public class PropertyValue : IEquatable<PropertyValue>
{
    public const long kFalse = 0;
    public const long kTrue = 1;

    public PropertyValue(PropertyType type)
    {
        Type = type;
    }

    public PropertyType Type { get; }
    public long? IntValue { get; set; }
    public double? FloatValue { get; set; }
    public string StringValue { get; set; }
    /// <summary>The text a value list shows for this value, where the camera gives one.</summary>
    public string PresentationString { get; set; }

    public static explicit operator PropertyValue(uint value) => new(PropertyType.UInt32) { IntValue = value };
    public static implicit operator PropertyValue(bool value) => new(PropertyType.Bool) { IntValue = value ? kTrue : kFalse };

    public bool Equals(PropertyValue other) =>
        other != null && IntValue == other.IntValue && FloatValue == other.FloatValue && StringValue == other.StringValue;

    public override bool Equals(object obj) => Equals(obj as PropertyValue);
    public override int GetHashCode() => HashCode.Combine(IntValue, FloatValue, StringValue);

    public override string ToString() =>
        StringValue ?? (FloatValue.HasValue ? FloatValue.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                            : IntValue?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty);

    internal PropertyValue Copy() => new(Type) { IntValue = IntValue, FloatValue = FloatValue, StringValue = StringValue, PresentationString = PresentationString };
}

/// <summary>The limits of a property's value.</summary>
public class PropertyRange
{
    public bool Has { get; init; }
    public PropertyValue Min { get; init; }
    public PropertyValue Max { get; init; }
}

/// <summary>What the camera tells of one property: its names, access, limits, value list and current value.</summary>
public class PropertySpec
{
    public uint Id { get; init; }
    public string Name { get; init; }
    public string Description { get; init; }
    public string GroupName { get; init; }
    public string UnitString { get; init; } = string.Empty;
    public string Format { get; init; } = string.Empty;
    public uint DisplayIndex { get; init; }
    public bool DisplayAsHex { get; init; }
    public bool ReadOnly { get; init; }
    public bool SelectOnly { get; init; }
    public bool Enabled { get; init; } = true;
    public bool RefreshRequired { get; init; }
    public PropertyUserLevel UserLevel { get; init; } = PropertyUserLevel.Beginner;
    public PropertyUserLevel BrowserUserLevel => UserLevel;
    public PropertyValue Value { get; set; }
    public PropertyValue Default { get; init; }
    public PropertyRange Range { get; init; }
    public PropertyValue[] ValueMapper { get; init; }
}

public enum DownloadFileId { FileList = 1, kCurrentLogFile = 2 }

public enum UploadFileId { Firmware = 1, UPLOAD_FILE_FIRMWARE_PACKAGE = Firmware }

/// <summary>Notifications of one camera.</summary>
public enum EventType
{
    CameraImageReady,
    CameraPreviewReady,
    ImageTransferBegin,
    ImageTransferProgress,
    CameraDisconnected,
    PropertyChanged,
    CameraFound,
    CameraRemoved,
    CameraOpened,
    CameraClosed
}

/// <summary>Notifications of the SDK as a whole (cameras coming and going).</summary>
public static class SdkEventType
{
    public const EventType CameraFound = EventType.CameraFound;
    public const EventType CameraRemoved = EventType.CameraRemoved;
    public const EventType CameraOpened = EventType.CameraOpened;
    public const EventType CameraClosed = EventType.CameraClosed;
}

/// <summary>A full image the camera has delivered: its file name and bytes.</summary>
public interface IFullImage : IDisposable
{
    string FileName { get; }
    ReadOnlyMemory<byte> Data { get; }
}

/// <summary>A notification a <see cref="Listener"/> waited for.</summary>
public interface INotificationEvent : IDisposable
{
    EventType Type { get; }
    bool IsSdkEvent { get; }
    bool IsCameraEvent { get; }
    bool IsPropertyEvent { get; }
    CameraDescriptor Camera { get; }
    uint? PropertyId { get; }
    IFullImage FullImage { get; }
    int TransferProgressPercent { get; }
}

/// <summary>The SDK's version.</summary>
public class Sdk
{
    public static Sdk Get { get; } = new();
    public Version GetVersion() => typeof(Sdk).Assembly.GetName().Version ?? new Version(1, 0, 0);
    public string GetBuildHash() => "simulated";
}
