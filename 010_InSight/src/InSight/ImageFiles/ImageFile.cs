/*
 * Wraps one ImageData record as a bindable UI item that re-raises the record's property changes as
 * its own, builds display strings from its metadata, and provides a frozen thumbnail. The
 * thumbnail is loaded lazily: the first read of Thumbnail queues GetThumbnail on a worker thread,
 * which turns the preview pixels into a BitmapImage and assigns it on the UI thread, while
 * SetThumbnail lets other code supply a ready image. Equality uses camera serial plus capture
 * number, and a change to IsProcessed or Quality marks the image sort dirty when the list is
 * sorted by that field.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Imaging;
using Caliburn.Micro;
using EngineUtils;
using P1WindowsFoundation.KeyboardManager;
using InSight.EventGroups;
using InSight.Project;
using InSight.UiMain;
using PixelFormat = System.Drawing.Imaging.PixelFormat;

namespace InSight.ImageFiles;

internal class ImageFile : PropertyChangedBase, IEquatable<ImageFile>
{
    private BitmapImage _thumbnail;
    private bool _isSelectedTemp;
    /// <summary>
    /// Set by the first Thumbnail read that queues a load and never reset, so a load that finds no
    /// preview is not retried by later reads.
    /// </summary>
    private bool _thumbnailRequested;
    private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;

    public ObservableCollection<ContextMenuShortcutObject> ContextMenuItemsList { get; set; } =
        new ObservableCollection<ContextMenuShortcutObject>();

    public ImageFile(ImageData imageData, UiConfigurationEventGroup uiConfigurationEventGroup)
    {
        ImageData = imageData;
        _uiConfigurationEventGroup = uiConfigurationEventGroup;
        FileName = Path.GetFileName(imageData.AbsoluteRawPath);

        // The static lambda receives this ImageFile as an argument instead of capturing it, and
        // passes each ImageData change to OnImageDataPropertyChanged.
        EngineUtils.WeakEventHandler.PropertyChanged<ImageData, ImageFile>(ImageData, this, static (image, a, args) => a.OnImageDataPropertyChanged(image, args));
    }
    /// <summary>
    /// Builds a 96 dpi Rgb24 BitmapSource from the preview's size, stride and bytes, re-encodes it
    /// as a frozen BitmapImage and publishes it; returns early when a thumbnail already exists or
    /// there is no preview.
    /// </summary>
    public void GetThumbnail()
    {
        if (_thumbnail != null) return;

        var bi = ImageData.Preview;

        if (bi == null) return;

        var bs = BitmapSource.Create(
            bi.Width,
            bi.Height,
            96,
            96,
            System.Windows.Media.PixelFormats.Rgb24,
            null,
            bi.Data.ToArray(),
            bi.Stride
        );

        var bitmapImage = ConvertBitmapSourceToBitmapImage(bs);
        bitmapImage.Freeze();

        Thumbnail = bitmapImage;

        // The UI-thread assignment raises the change notification there; freezing is what lets the
        // image pass from the worker thread.
        Execute.OnUIThread(()=>Thumbnail = bitmapImage);
    }

    /// <summary>
    /// Unlike GetThumbnail, both SetThumbnail overloads also set IsNewPreviewCreated, which raises
    /// no notification of its own.
    /// </summary>
    public void SetThumbnail(BitmapSource bitmapSource)
    {
        var bitmapImage = ConvertBitmapSourceToBitmapImage(bitmapSource);
        bitmapImage.Freeze();

        Execute.OnUIThread(() =>
        {
            Thumbnail = bitmapImage;
            IsNewPreviewCreated = true;
        });
    }

    public void SetThumbnail(BitmapImage bitmapImage)
    {
        Execute.OnUIThread(() =>
        {
            Thumbnail = bitmapImage;
            IsNewPreviewCreated = true;
        });
    }

    /// <summary>
    /// Equality compares the combined id strings, e.g. serial "AB" and capture 7 give "AB7"; a null
    /// other is never equal.
    /// </summary>
    public bool Equals(ImageFile other)
    {
        if (other == null)
        {
            return false;
        }

        var thisId = GetId();
        var otherId = other.GetId();

        return thisId.Equals(otherId);
    }

    private string GetId()
    {
        return ImageData.CameraSerialNo + ImageData.CaptureNumber;
    }

    /// <summary>
    /// Re-raises ImageData changes under this wrapper's property names; LastProcessInfo is built
    /// from processing data, so it is refreshed together with IsProcessed, and names not listed are
    /// ignored.
    /// </summary>
    private void OnImageDataPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        switch (e.PropertyName)
        {
            case "IsProcessed":
                NotifyOfPropertyChange("IsProcessed");
                NotifyOfPropertyChange("LastProcessInfo");

                // The order is invalidated only when the list is currently sorted by this field;
                // the option is compared by its enum name.
                if (_uiConfigurationEventGroup.SelectedImageSortOption.Value == ImageSortOption.Processed.ToString())
                {
                    _uiConfigurationEventGroup.IsImageSortDirty.Data = true;
                }

                break;
            case "Quality":
                NotifyOfPropertyChange("Quality");

                if (_uiConfigurationEventGroup.SelectedImageSortOption.Value == ImageSortOption.Quality.ToString())
                {
                    _uiConfigurationEventGroup.IsImageSortDirty.Data = true;
                }

                break;
            case "IsSelected":
                NotifyOfPropertyChange("IsSelected");
                break;
            case "FailedProcessing":
                NotifyOfPropertyChange("FailedProcessing");
                break;
            case "ErrorMessage":
                NotifyOfPropertyChange("ErrorMessage");
                break;
        }
    }

    /// <summary>
    /// GDI+ Format24bppRgb keeps its bytes in blue, green, red order, so the source must be 24-bit
    /// RGB and is swapped first; the caller owns the returned Bitmap, which is IDisposable.
    /// </summary>
    public Bitmap GetBitmap(BitmapSource source)
    {
        source = CorrectRedBlueChannels(source);

        var bitmap = new Bitmap(source.PixelWidth, source.PixelHeight, PixelFormat.Format24bppRgb);

        BitmapData data = bitmap.LockBits(new Rectangle(System.Drawing.Point.Empty, bitmap.Size), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb);

        source.CopyPixels(Int32Rect.Empty, data.Scan0, data.Height * data.Stride, data.Stride);

        bitmap.UnlockBits(data);

        return bitmap;
    }

    public BitmapImage ConvertBitmapSourceToBitmapImage(BitmapSource bitmapSource)
    {
        using (MemoryStream memoryStream = new MemoryStream())
        {
            // Create a BmpBitmapEncoder to encode the BitmapSource
            BmpBitmapEncoder encoder = new BmpBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(bitmapSource));
            encoder.Save(memoryStream);

            // Rewinding after Save lets the decoder read from the start; OnLoad decodes everything
            // in EndInit, so the stream can be disposed when the using block ends.
            memoryStream.Position = 0;

            // Create a BitmapImage from the MemoryStream
            BitmapImage bitmapImage = new BitmapImage();
            bitmapImage.BeginInit();
            bitmapImage.StreamSource = memoryStream;
            bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
            bitmapImage.EndInit();
            bitmapImage.Freeze();

            return bitmapImage;
        }
    }

    /// <summary>
    /// Copies the pixels with a tightly packed stride and swaps the first and third byte of each
    /// triple, e.g. 10, 20, 30 becomes 30, 20, 10, then labels the result Bgr24 with the source
    /// DPI.
    /// </summary>
    BitmapSource CorrectRedBlueChannels(BitmapSource bitmapSource)
    {
        int width = bitmapSource.PixelWidth;
        int height = bitmapSource.PixelHeight;
        // Bits are rounded up to whole bytes: (24 + 7) / 8 = 3, so a 100-pixel row has stride 300.
        int stride = width * ((bitmapSource.Format.BitsPerPixel + 7) / 8);

        byte[] pixels = new byte[height * stride];
        bitmapSource.CopyPixels(pixels, stride, 0);

        for (int i = 0; i < pixels.Length; i += 3)
        {
            // Swap RGB to BGR
            (pixels[i], pixels[i + 2]) = (pixels[i + 2], pixels[i]);
        }

        return BitmapSource.Create(
            width, height, bitmapSource.DpiX, bitmapSource.DpiY,
            System.Windows.Media.PixelFormats.Bgr24, null,
            pixels, stride);
    }
    public ImageData ImageData { get; }
    public string FileName { get; }

    public BitmapImage Thumbnail
    {
        get
        {
            // The first read with no thumbnail, and a preview that may exist, queues GetThumbnail
            // on the thread pool and returns null; the later assignment raises the change that
            // rebinds the view.
            if (_thumbnail == null && _thumbnailRequested == false && ImageData.PreviewState != PreviewState.PreviewNotAvailable)
            {
                _thumbnailRequested = true;

                Task.Run(GetThumbnail);
            }

            return _thumbnail;
        }
        set => Set(ref _thumbnail, value);
    }
    public bool IsNewPreviewCreated { get; private set; }

    public int Quality
    {
        get => ImageData.Quality;
        set => ImageData.Quality = value;
    }
    public bool IsSelected
    {
        get => ImageData.IsSelected;
        set
        {
            if (ImageData.IsSelected != value)
            {
                ImageData.IsSelected = value;
                NotifyOfPropertyChange(() => IsSelected);
            }
        }
    }

    public bool IsSelectedTemp
    {
        get => _isSelectedTemp;
        set => Set(ref _isSelectedTemp, value);
    }
    public bool IsProcessed
    {
        get => ImageData.IsProcessed;
        set => ImageData.IsProcessed = value;
    }
    public bool FailedProcessing
    {
        get => ImageData.FailedProcessing;
        set => ImageData.FailedProcessing = value;
    }
    public string ErrorMessage
    {
        get => ImageData.ErrorMessage;
        set => ImageData.ErrorMessage = value;
    }

    public string LastProcessInfo
        => $"Recipe: {ImageData.LastProcessRecipe}\n{ImageData.LastProcessDateTime:g}\nPress for Showing In Folder";

    public string ScpCaptureNumber => "Capture: " + ImageData.CaptureNumber;

    /// <summary>
    /// DateTime.MinValue means no GPS time and shows N/A.
    /// </summary>
    public string ScpGpsTimestamp
    {
        get
        {
            var gpsTime = "N/A";
            if (!ImageData.MetaData.GpsTimeStampUTC.Equals(DateTime.MinValue))
            {
                gpsTime = ImageData.MetaData.GpsTimeStampUTC.ToString("dd/MM/yyyy HH:mm:ss");
            }

            return gpsTime;
        }
    }

    /// <summary>
    /// Expects a date with colon separators, a space, then the time, as in yyyy:MM:dd HH:mm:ss; the
    /// date's colons become slashes so it parses with invariant culture as UTC, then it prints day
    /// first. A value without a space throws on the [1] index.
    /// </summary>
    public string ScpExifTime
    {
        get
        {
            var iqExifDataGpsTimeValue = ImageData.MetaData.DateTimeOriginal.Split(" ");
            return DateTime.Parse(iqExifDataGpsTimeValue[0].Replace(":", "/") + " " + iqExifDataGpsTimeValue[1],
                    CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal)
                .ToString("dd/MM/yyyy HH:mm:ss");
        }
    }

    /// <summary>
    /// -1 shows Bad, 1 shows Good, and any other value, such as 0, shows a dash.
    /// </summary>
    public string ScpQuality
    {
        get
        {
            if (Quality == -1)
            {
                return "Quality: Bad";
            }

            if (Quality == 1)
            {
                return "Quality: Good";
            }

            return "Quality: -";
        }
    }

    public string ScpCustomTag => ImageData.CustomTag;

    /// <summary>
    /// Three decimals with the current culture's separator, e.g. 12.34567 shows 12.346.
    /// </summary>
    public string ScpLatitude => "Latitude: " + ImageData.MetaData.Latitude.ToString("0.000");

    public string ScpLongitude => "Longitude: " + ImageData.MetaData.Longitude.ToString("0.000");

    public string ScpAltitude => "Altitude: " + ImageData.MetaData.Altitude.ToString("0.000");

    public string ScpPitch => "Pitch: " + ImageData.MetaData.Pitch.ToString("0.000");

    public string ScpRoll => "Roll: " + ImageData.MetaData.Roll.ToString("0.000");

    public string ScpYaw => "Yaw: " + ImageData.MetaData.Yaw.ToString("0.000");

    public string ScpRawPath => ImageData.AbsoluteRawPathCompact ?? "";

    public string ScpProcessed => ImageData.IsProcessed ? "Processed" : "Not Processed" ?? "";
}
