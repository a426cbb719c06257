/*
 * Turns a raw image file into a frozen WPF thumbnail, metadata and an exposure estimate.
 * ExtractPreview reads the embedded RGB24 preview through the image SDK and wraps it in a
 * BitmapSource. It then converts that to a GDI+ Bitmap, saves it as an in-memory BMP and loads the
 * BMP into a BitmapImage. The exposure deviation is computed from the same preview bytes.
 * Exceptions in this path are logged, and the method returns null.
 */
using System.Drawing;
using System.Drawing.Imaging;
using Caliburn.Micro;
using InSight.Project;
using P1.ImageSdk;
using P1Infrastructure.Logging;

namespace InSight.Camera.Services;

internal static class ImagePreviewService
{
    /// <summary>
    /// Extracts preview from an image file
    /// </summary>
    /// <param name="fullPath">path to image file</param>
    /// <returns>ImagePreviewResult with preview and other meta data</returns>
    public static ImagePreviewResult? ExtractPreview(string fullPath)
    {
        try
        {
            var rawImage = new RawImage(fullPath);
            var preview = rawImage.GetPreview();
            // A width under 5 is only logged. Processing continues with whatever preview came
            // back.
            if (preview.Width < 5)
            {
                Logger.LogDebug("Image has no preview - should we generate one?");
            }

            var metaData = new ImageMetaData();
            ImageMetaData? imageMetaData = null;
            // MetaData stays null when the SDK cannot initialise it from the raw image, and the
            // thumbnail is still returned.
            if (metaData.InitFromRawImage(rawImage))
            {
                imageMetaData = metaData;
            }
            rawImage.Dispose();

            var bitmapSource =
                System.Windows.Media.Imaging.BitmapSource.Create(preview.Width, preview.Height, 96, 96,
                    System.Windows.Media.PixelFormats.Rgb24, null, preview.Data.ToArray(), preview.Stride);

            var bitmapImage = ConvertBitmapSourceToBitmapImage(bitmapSource);
            // Freezing makes the BitmapImage read-only, so WPF lets threads other than the
            // creating one use it.
            bitmapImage.Freeze();

            float exposureDeviation;
            bool valid;
            exposureDeviation = GetExposureDeviation(preview.Width, preview.Height, preview.Stride, preview.Data.ToArray(), out valid);

            return new ImagePreviewResult()
            {
                Thumbnail = bitmapImage, 
                MetaData = imageMetaData,
                ExposureDeviation = exposureDeviation,
                ExposureDeviationValid = valid
            };
        }
        catch (Exception ex)
        {
            Logger.LogWarning("ImagePreviewService: failed fetching preview. " + ex.Message);
            return null;
        }
    }

    public static System.Windows.Media.Imaging.BitmapImage ConvertBitmapSourceToBitmapImage(
        System.Windows.Media.Imaging.BitmapSource bitmapSource)
    {
        var bitmap = GetBitmap(bitmapSource);
        // The stream is disposed when the method exits. This works because the OnLoad cache option
        // below makes EndInit read all the pixels first.
        using var memoryStream = new System.IO.MemoryStream();
        bitmap.Save(memoryStream, ImageFormat.Bmp);
        memoryStream.Position = 0;
        var bitmapImage = new System.Windows.Media.Imaging.BitmapImage();

        try
        {
            bitmapImage.BeginInit();
            bitmapImage.StreamSource = memoryStream;
            bitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad;
            bitmapImage.EndInit();
            bitmap.Dispose();
        }
        catch (Exception e)
        {
            Logger.LogError("Unable to load bitmap " + e.Message);
        }

        return bitmapImage;
    }
    
    public static Bitmap GetBitmap(System.Windows.Media.Imaging.BitmapSource source)
    { 
        // Expects 24-bit pixels packed with no row padding. Bytes 0 and 2 of every 3-byte pixel
        // are swapped and the result is relabelled Bgr24, so the colours stay the same:
        // R=200,G=100,B=50 is stored as 50,100,200.
        System.Windows.Media.Imaging.BitmapSource CorrectRedBlueChannels(System.Windows.Media.Imaging.BitmapSource bitmapSource)
        {
            int width = bitmapSource.PixelWidth;
            int height = bitmapSource.PixelHeight;
            int stride = width * ((bitmapSource.Format.BitsPerPixel + 7) / 8);
            byte[] pixelData = new byte[height * stride];
            bitmapSource.CopyPixels(pixelData, stride, 0);

            for (int i = 0; i < pixelData.Length; i += 3)
            {
                    (pixelData[i], pixelData[i+2]) = (pixelData[i+2], pixelData[i]);
            }

            var correctedBitmapSource =
                System.Windows.Media.Imaging.BitmapSource.Create(width, height, bitmapSource.DpiX, bitmapSource.DpiY,
                    System.Windows.Media.PixelFormats.Bgr24, null, pixelData, stride);
            return correctedBitmapSource;
        } 
        
        source = CorrectRedBlueChannels(source);

        // GDI+ 32bppPArgb keeps pixels in B,G,R,A byte order, matching WPF's Pbgra32. The
        // converted pixels are therefore copied straight into the locked buffer, and
        // Int32Rect.Empty copies the whole image.
        Bitmap bmp = new Bitmap(source.PixelWidth, source.PixelHeight, PixelFormat.Format32bppPArgb);
        BitmapData data = bmp.LockBits(new Rectangle(System.Drawing.Point.Empty, bmp.Size), ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb);
        new System.Windows.Media.Imaging.FormatConvertedBitmap(source, System.Windows.Media.PixelFormats.Pbgra32, null, 0)
            .CopyPixels(System.Windows.Int32Rect.Empty, data.Scan0, data.Height * data.Stride, data.Stride);
        bmp.UnlockBits(data);
        return bmp;
    }

    public static float GetExposureDeviation(int width, int height, int stride, byte[] data, out bool valid)
    {
        // The loop below moves to each row with width*3 and reads three bytes per pixel, so padded
        // strides are refused with valid set to false.
        if (stride != width * 3)
        {
            valid = false;
            Logger.LogWarning("Preview has unexpected format for calculating exposure deviation");
            return 0f;
        }

        // Previews narrower than 10 pixels are treated as unusable.
        if (width < 10)
        {
            valid = false;
            return 0f;
        }
        
        // histogram with 256 bins
        float[] histogram = new float[256]; 
                
        // helpers to guide the histogram building, slightly privileging the central area of the image
        float[] xHelper = new float[width];
        for (int j = 0; j < width; j++)
        {
            // The weight is 1-((cos(2πj/width)+1)/2)^3. It is 0 at the left edge, 0.875 a quarter
            // of the way across and 1 at the centre, so border pixels count less.
            xHelper[j] = 1.0f - (float)Math.Pow((Math.Cos(j / (float)width * 2.0f * (float)Math.PI) * 0.5 + 0.5), 3); 
        }
        
        for (int i = 0; i < height; i++)
        {
            int offset = i * width * 3;
            float yHelper = 1.0f - (float)Math.Pow((Math.Cos(i / (float)height * 2.0f * (float)Math.PI) * 0.5 + 0.5), 3);

            for (int j = 0; j < width; j++)
            {
                // Bytes are read in R,G,B order. C# evaluates the three offset++ operands left to
                // right. White gives 255, so the clamp only guards against float rounding.
                int v = (int)(data[offset++] * 0.299f + data[offset++] * 0.587f + data[offset++] * 0.114f); // luma
                // Each pixel adds its combined column and row weight to the bin of its luma, not a
                // count of 1.
                histogram[v > 255 ? 255 : v] += xHelper[j] * yHelper;
            }
        }

        float sum = 0.0f;
        float weightedSum = 0.0f;
        for (int i = 0; i <= 255; i++)
        {
            weightedSum += histogram[i] * i;
            sum += histogram[i];
        }

        // The sum is zero only when every weight is zero, for example a preview one pixel tall,
        // where yHelper is 0. Such a preview returns 0 and is still marked valid.
        if (sum == 0.0)
        {
            valid = true;
            return 0.0f;
        }

        // The weighted mean luma m is normalised, raised to 1.8, rescaled, offset by 0.5 and
        // divided by 45.9, and base-2 log of that, minus 0.3, is returned. For m=128:
        // (128/255)^1.8*255≈73.75, (73.75+0.5)/45.9≈1.618, log2 gives about 0.694, and minus 0.3
        // gives about 0.39. A mean near 110 gives 0.
        float deviation = (float)(Math.Log(((float)Math.Pow(weightedSum / sum / 255.0f, 1.8f) * 255.0f + 0.5f) / 45.9f) / Math.Log(2.0)) - 0.3f;

        valid = true;
        return deviation;
    }
}
