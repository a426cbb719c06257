// Stand-in for the camera maker's native camera SDK (P1.CameraSdk): a simulated camera. The cameras it finds are
// simulated devices (by default one on USB; set P1_SIMULATED_CAMERAS, e.g. "usb:SIM0001;usb:SIM0002", for others,
// and any camera on a loopback address answers as an IP camera). Triggering one makes a raw image file with its
// metadata (P1.ImageSdk's raw format) that is delivered as a full image.
using System.Net;
using P1.ImageSdk;

namespace P1.CameraSdk;

/// <summary>An open camera: its properties, capture, file transfer and image subscription.</summary>
public class Camera : IDisposable
{
    private bool _open = true;

    private Camera(SimulatedDevice device, string bufferFolder)
    {
        Device = device;
        BufferFolder = bufferFolder;
        Subscriptions = new CameraSubscriptions();
        device.Open(this);
    }

    internal SimulatedDevice Device { get; }
    internal string BufferFolder { get; }

    public CameraSubscriptions Subscriptions { get; }

    /// <summary>The cameras that can be opened now.</summary>
    public static CameraDescriptor[] AvailableCameras() => SimulatedDevice.All().Select(d => d.Descriptor).ToArray();

    public static Camera OpenUsbCamera(string serialNumber, string bufferFolder)
    {
        var device = SimulatedDevice.All().FirstOrDefault(d => d.Connection != TetherConnection.kTcpIp && d.Serial == serialNumber)
                     ?? throw new SdkException(ErrorCode.CameraNotFound, $"No camera with serial number {serialNumber} on USB");
        return new Camera(device, bufferFolder);
    }

    public static Camera OpenIpCamera(string ipAddress, string bufferFolder)
    {
        if (!IPAddress.TryParse(ipAddress, out var address) || !IPAddress.IsLoopback(address))
            throw new SdkException(ErrorCode.CameraNotFound, $"No camera answers at {ipAddress}");
        return new Camera(SimulatedDevice.ForIp(ipAddress), bufferFolder);
    }

    public bool IsOpen() => _open && Device.IsOpen;

    public void Close()
    {
        if (!_open)
            return;
        _open = false;
        Device.Close(this);
    }

    public void Dispose()
    {
        Close();
        GC.SuppressFinalize(this);
    }

    public uint[] AllPropertyIds() => Device.PropertyIds();

    public PropertyValue Property(uint propertyId) => CheckOpen().Device.Spec(propertyId).Value.Copy();

    public PropertySpec PropertySpec(uint propertyId) => CheckOpen().Device.Spec(propertyId);

    /// <summary>Sets a property; false where the value is the one it had.</summary>
    public bool SetProperty(uint propertyId, PropertyValue value) => CheckOpen().Device.Set(propertyId, value);

    /// <summary>Takes a picture; the image arrives as a <see cref="EventType.CameraImageReady"/> notification to image subscribers.</summary>
    public void TriggerCapture() => CheckOpen().Device.Capture(this);

    public void DownloadFile(DownloadFileId fileId, string targetFilePath)
    {
        CheckOpen();
        string text = fileId switch
        {
            DownloadFileId.kCurrentLogFile => Device.LogText(),
            DownloadFileId.FileList => string.Join(Environment.NewLine, Device.CapturedFiles()),
            _ => throw new SdkException(ErrorCode.FileNotFound, $"The camera has no file {fileId}")
        };
        File.WriteAllText(targetFilePath, text);
    }

    public void UploadFile(UploadFileId fileId, string sourceFilePath)
    {
        CheckOpen();
        if (!File.Exists(sourceFilePath))
            throw new SdkException(ErrorCode.FileNotFound, $"File not found: {sourceFilePath}");
        Device.Log($"Upload {fileId}: {Path.GetFileName(sourceFilePath)} ({new FileInfo(sourceFilePath).Length} bytes)");
    }

    /// <summary>Feature packs are not offered by the simulated camera.</summary>
    public bool SupportsFeaturePackRequests() => false;

    /// <summary>
    /// Unlocks a paid feature pack with the vendor's authorization and returns the number of
    /// properties it adds. The simulated camera has no feature packs, so every authorization is refused.
    /// </summary>
    public int EnableFeaturePack(byte[] authorization) =>
        throw new SdkException(ErrorCode.NotSupported, "The camera takes no feature packs");

    private Camera CheckOpen() =>
        IsOpen() ? this : throw new SdkException(ErrorCode.CameraNotOpen, "The camera is not open");

    public override string ToString() => Device.Descriptor.ToString();
}

/// <summary>What a camera sends without being asked.</summary>
public class CameraSubscriptions
{
    public ImageSubscription FullImages { get; } = new();
}

public class ImageSubscription
{
    public bool IsSubscribed { get; private set; }
    public void Subscribe() => IsSubscribed = true;
    public void Unsubscribe() => IsSubscribed = false;
}
