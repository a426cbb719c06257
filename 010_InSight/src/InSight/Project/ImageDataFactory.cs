/*
 * Checks that a path is an existing, visible IIQ file and builds an ImageData from the metadata
 * the image SDK reads from it. Each rejection sets a localized message, logs it at debug level and
 * returns false with imageData null. SDK access goes through a per-factory lock.
 */
using System;
using System.IO;

using P1.ImageSdk;

using P1Infrastructure.Localization;
using P1Infrastructure.Logging;

namespace InSight.Project;

internal class ImageDataFactory
{
    private readonly object _lockImageSdk = new();

    public bool TryCreateImageData(string rawPath, out ImageData imageData, out string message)
    {
        message = "";
        imageData = null;

        if (!File.Exists(rawPath))
        {
            message = Strings.Lookup("Message.Message", rawPath + " doesn't exist");
            Logger.LogDebug("ImageDataFactory: " + message);
            return false;
        }

        try
        {
            // ToUpper makes the check case-insensitive: a.iiq passes, while a.IIQ.bak yields .BAK
            // and is rejected.
            if (Path.GetExtension(rawPath).ToUpper() != ".IIQ")
            {
                message = Strings.Lookup("Message.Message", rawPath + " isn't an IIQ image");
                Logger.LogDebug("ImageDataFactory: " + message);
                return false;
            }

            if ((File.GetAttributes(rawPath) & FileAttributes.Hidden) != 0)
            {
                message = Strings.Lookup("Message.Message", rawPath + " is hidden we will ignore it");
                Logger.LogDebug("ImageDataFactory: " + message);
                return false;
            }

            ImageMetaData meta = new();

            // Only one thread per factory instance opens a raw image at a time; separate factories
            // do not share this lock.
            lock (_lockImageSdk)
            {
                RawImage img = new(rawPath);

                if (!meta.InitFromRawImage(img))
                {
                    message = Strings.Lookup("Message.Message", rawPath + " isn't an IIQ image - no metadata");
                    Logger.LogDebug("ImageDataFactory: " + message);
                    img.Dispose();
                    return false;
                }

                img.Dispose();
            }

            imageData = new ImageData(meta.CameraSerialNo, meta.CaptureNumber, rawPath)
            {
                MetaData = meta
            };
        }
        catch (Exception ex)
        {
            // Any exception from attribute reads or the SDK becomes a false result; imageData
            // stays null because it is assigned only after every check passes.
            message = Strings.Lookup("Message.Message", rawPath + " failed to initialize. " + ex.Message);
            Logger.LogDebug("ImageDataFactory: " + message);
            return false;
        }

        return true;
    }

    public ImageDataFactory()
    {
    }
}
