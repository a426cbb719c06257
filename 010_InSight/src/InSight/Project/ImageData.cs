/*
 * Models one raw capture for display and processing: its path, camera identity, metadata,
 * processing state and a preview loaded on first read. The raw file is opened through the image
 * SDK only when the preview is first read or GPS data is re-read. Only Quality, IsProcessed,
 * FailedProcessing and ErrorMessage raise change notifications. Convert settings are kept as a
 * serialized string.
 */
using System;
using System.IO;

using Caliburn.Micro;

using P1.ImageSdk;

using P1Infrastructure.Localization;
using P1Infrastructure.Logging;

namespace InSight.Project;

internal class ImageData : PropertyChangedBase, IDisposable
{
    private int _quality;
    private bool _isProcessed;
    private bool _failedProcessing;
    private string _errorMessage = string.Empty;

    private BitmapImage _preview;

    public string LastProcessRecipe { get; set; } = "Unknown";

    public ImageData()
    {
    }

    public ImageData(string cameraSerialNumber, ulong captureNumber, string rawPath)
    {
        CameraSerialNo = cameraSerialNumber;
        CaptureNumber = captureNumber;
        AbsoluteRawPath = rawPath;
    }

    /// <summary>
    /// Releases and clears the cached preview, so a later read of Preview loads it again from the
    /// raw file.
    /// </summary>
    public void Dispose()
    {
        _preview?.Dispose();
        _preview = null;
    }

    public bool ReReadGpsData()
    {
        try
        {
            using RawImage img = new(AbsoluteRawPath);
            // The using declaration disposes the raw image once GPS data is re-initialised; open
            // failures are logged and return false.
            return MetaData.ReInitGpsData(img);
        }
        catch (Exception ex)
        {
            Logger.LogWarning("Unable to open file " + AbsoluteRawPath + ". Exception: " + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// Starts as a serialized default ConvertConfig and changes only through the ConvertConfig
    /// setter.
    /// </summary>
    public string SerializedConvertConfig { get; private set; } = new ConvertConfig().Serialize();

    public ImageMetaData MetaData { get; set; } = new();

    private BitmapImage UpdatePreview()
    {
        BitmapImage bmp;

        try
        {
            RawImage img = new(AbsoluteRawPath);
            bmp = img.GetPreview();
            // A bitmap narrower than 5 pixels, e.g. 4 wide, marks the preview unavailable but is
            // still returned and cached by Preview.
            if (bmp.Width < 5)
            {
                PreviewState = PreviewState.PreviewNotAvailable;
            }
            else
            {
                PreviewState = PreviewState.PreviewAvailable;
            }

            img.Dispose();
        }
        catch (Exception ex)
        {
            PreviewState = PreviewState.PreviewNotAvailable;
            Logger.LogWarning("ImageData: failed fetching preview. " + ex.Message);
            // Returning null leaves the Preview cache empty, so the next read tries the raw file
            // again.
            return null;
        }

        return bmp;
    }

    public string Name
    {
        get
        {
            try
            {
                // For C:\x\A001.IIQ this yields A001; any failure yields an empty string.
                return Path.GetFileNameWithoutExtension(AbsoluteRawPath);
            }
            catch (Exception ex)
            {
                Logger.LogError("ImageData: Failed getting image file name for " + AbsoluteRawPath + ". " + ex.Message);
                return "";
            }
        }
    }

    public string CameraSerialNo { get; set; }

    public ulong CaptureNumber { get; set; }

    public string AbsoluteRawPath { get; set; }

    public string AbsoluteRawPathCompact { get; set; }

    public string RelativeRawPath { get; set; }

    public string CustomTag
    {
        get => MetaData.CustomInformation == null ? "-" : MetaData.CustomInformation;
        // The empty private setter discards assignments, so the tag always reflects MetaData.
        private set { }
    }

    public ImageStatus Status { get; set; }

    public bool IsHidden { get; set; }

    public bool IsSelected { get; set; }

    public int Quality
    {
        get => _quality;
        set
        {
            Set(ref _quality, value);
        }
    }

    public bool IsProcessed
    {
        get => _isProcessed;
        set
        {
            Set(ref _isProcessed, value);
        }
    }

    public bool FailedProcessing
    {
        get => _failedProcessing;
        set
        {
            Set(ref _failedProcessing, value);
        }
    }

    public string LastProcessFilePath { get; set; }

    public DateTime LastProcessDateTime { get; set; }

    public string ErrorMessage
    {
        get => _errorMessage;
        set
        {
            Set(ref _errorMessage, value);
        }
    }

    public BitmapImage Preview
    {
        get
        {
            return _preview ??= UpdatePreview();
        }
        set
        {
            _preview = value;
        }
    }

    /// <summary>
    /// Within this class only UpdatePreview assigns it, so it holds its default until Preview is
    /// first read.
    /// </summary>
    public PreviewState PreviewState { get; set; }

    public ConvertConfig ConvertConfig
    {
        // Each get deserializes a new object, so edits to it persist only when that object is
        // assigned back.
        get => ConvertConfig.Deserialize(SerializedConvertConfig);
        set => SerializedConvertConfig = value.Serialize();
    }
}
