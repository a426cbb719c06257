using System;
using System.Collections.Generic;
using System.Globalization;
using P1.ImageSdk;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using EntityIDType = System.UInt64;

// ReSharper disable InconsistentNaming
// ReSharper disable InconsistentlySynchronizedField

namespace InSight.Project;

/// <summary>
/// Holds capture metadata read from one raw image. InitFromRawImage fills it, and ReInitGpsData
/// refreshes only the GPS fields.
/// </summary>
internal class ImageMetaData
{
    /// <summary>
    /// Determines whether to treat all GpsTimeStamps as UTC.
    /// </summary>
    /// <remarks>
    /// True: Treat all GpsTimeStamps as UTC. <br/>
    /// False: GpsTimeStamps are treated as GPS converted into UTC with the leap seconds added and UTC set as the newly correct time type. <br/>
    /// </remarks>
    public static bool GpsTimeIsUTC { get; set; }

    /// <summary>
    /// Returns false for images without a unique id or with zero size, and when any uncaught
    /// exception occurs. A missing optional tag never fails the read; it leaves that field at 0, ""
    /// or its fallback.
    /// </summary>
    public bool InitFromRawImage(RawImage image)
    {
        try
        {
            ImageTag? tag = GetTag(image, TagId.ImageUniqueId, nameof(UniqueId));
            UniqueId = tag?.StringValue ?? "";

            // An empty id is treated as "not an IIQ file", so the image is rejected before any
            // other tag is read.
            if (UniqueId == "")
            {
                // Adding extra check to screen out invalid images.
                Logger.LogDebug("File is not a valid IIQ file");
                return false;
            }

            Width = image.Width;
            Height = image.Height;
            if (Width == 0 || Height == 0)
            {
                Logger.LogDebug("File is not a valid IIQ file - image size is 0");
                return false;
            }

            tag = GetTag(image, TagId.IsoSpeedRatings, nameof(Iso));
            Iso = tag?.IntValue ?? 0;

            tag = GetTag(image, TagId.FNumber, nameof(Aperture));
            Aperture = tag?.DoubleValue ?? 0;
            if (Aperture == 0)
            {  // Aperture can possibly be stored in the ApertureValue tag.
                tag = GetTag(image, TagId.ApertureValue, nameof(Aperture));
                double value = tag?.DoubleValue ?? 0;
                if (value > 0)
                {
                    // ApertureValue is on the APEX scale, so the f-number is 2^(Av/2). For
                    // example, Av 4 gives f/4 and Av 5 gives about f/5.66. Zero or negative values
                    // keep Aperture at 0.
                    Aperture = Math.Pow(2, value / 2);
                }
            }

            tag = GetTag(image, TagId.ShutterSpeedValue, nameof(ShutterSpeed));
            ShutterSpeed = tag?.DoubleValue ?? 0;

            tag = GetTag(image, TagId.ExposureBias, nameof(ExposureBias));
            ExposureBias = tag?.DoubleValue ?? 0;

            tag = GetTag(image, TagId.Model, nameof(Model));
            Model = tag?.StringValue ?? "";

            tag = GetTag(image, TagId.SerialNumber, nameof(CameraSerialNo));
            CameraSerialNo = tag?.StringValue ?? "";

            // unique id from camera is hexadecimal. 0x05FF00G2181DB116 (including 0x)
            CaptureNumber = TryParseHexUniqueId(UniqueId);

            // eg. 2018:01:25 04:51:42.237000 - eg. 2018:01:25 04:51:42.237+10:00
            tag = GetTag(image, new TagId(TagType.Exif, 0x9003, ImageTagCategory.Unknown), nameof(DateTimeOriginal));
            DateTimeOriginal = tag?.StringValue ?? "";

            tag = GetTag(image, TagId.FocalLength, nameof(FocalLength));
            FocalLength = tag?.DoubleValue ?? 0;

            tag = GetTag(image, TagId.Orientation, nameof(Orientation));
            // A missing tag maps to 0, which is RawRotationAngle.Zero. A stored value outside 0..3
            // throws, and the outer catch then rejects the whole image.
            Orientation = GetRawRotationAngle(tag?.UIntValue ?? 0);

            // GetRawCaptureUInt32Tag? gives a kinda 'pseudo' formatted tag, as it's coming as hex.
            // But we can just read it as uint instead, it'll read the raw tag value.
            tag = GetTag(image, new TagId(TagType.RawCapture, 0x212), nameof(BlackTimeStamp));
            BlackTimeStamp = tag?.UIntValue ?? 0;

            tag = GetTag(image, new TagId(TagType.RawCapture, 0x112), nameof(CaptureTimeStamp));
            CaptureTimeStamp = tag?.UIntValue ?? 0;

            tag = GetTag(image, new TagId(TagType.RawCapture, (uint)RawCaptureTag.kRawCapTagImageFrameTemperature), nameof(ImageFrameTemperature));
            ImageFrameTemperature = tag?.DoubleValue ?? 0;

            tag = GetTag(image, new TagId(TagType.RawCapture, (uint)RawCaptureTag.kRawCapTagBlackFrameTemperature), nameof(BlackFrameTemperature));
            BlackFrameTemperature = tag?.DoubleValue ?? 0;

            tag = GetTag(image, new TagId(TagType.RawCapture, (uint)RawCaptureTag.kRawCapTagImageFrameTempStart), nameof(ImageFrameTempStart));
            ImageFrameTempStart = tag?.DoubleValue ?? 0;

            tag = GetTag(image, new TagId(TagType.RawCapture, (uint)RawCaptureTag.kRawCapTagLensShutterTemperature), nameof(ShutterTemperature));
            ShutterTemperature = tag?.DoubleValue ?? 0;

            // The tag bytes are read as a 32-bit float. Any exception here, such as a missing tag
            // or too few bytes, yields 4.6 instead of 0.
            PixelSizeUm = RunSafe(() => BitConverter.ToSingle(image.GetTag(new TagId(TagType.RawCapture, 0x22F)).Data), nameof(PixelSizeUm), 4.6);

            // eg. AF P 150/4.0 0.5m DF DC
            tag = GetTag(image, TagId.LensName, nameof(Lens));
            Lens = tag?.StringValue ?? "";

            // eg. 00.01.11
            tag = GetTag(image, new TagId(TagType.RawCapture, 0x301), nameof(Firmware));
            Firmware = tag?.StringValue ?? "";

            Xmp = GetTag(image, TagId.XmpPacket, nameof(Xmp))?.StringValue ?? "";

            MetaDataBase metaData = new MetaDataBase(image);

            CustomInformation = MetaDbUtilities.GetTagValueAsString(metaData, "xmp:custominformation:CustomInformation");

            // InitGpsData reads DateTimeOriginal as a last fallback for the date, so
            // DateTimeOriginal must be assigned before this call.
            InitGpsData(image, metaData);
            InitImuData(image);
            // A failed lookup gives a null result, which becomes GpsEventId 0.
            GpsEventId = RunSafe(image.GetGpsEventId, nameof(GpsEventId)).GetValueOrDefault();

            return true;
        }
        catch (Exception ex)
        {
            Logger.LogWarning("Unable to read metadata from file. Exception: " + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// Without IMU data, all angles are 0 and YawRef is Unavailable. Each angle is guarded on its
    /// own, so one bad value leaves the others intact.
    /// </summary>
    private void InitImuData(RawImage image)
    {
        ImuData? imu = null;
        try
        {
            imu = image.GetImuData();
        }
        catch (Exception ex)
        {
            Logger.LogError($"{nameof(ImageMetaData)}: failed getting imu data from raw image. " + ex.Message);
        }

        if (imu != null)
        {
            Roll = RunSafe(() => imu.Roll.DecimalValue, nameof(Roll));
            Pitch = RunSafe(() => imu.Pitch.DecimalValue, nameof(Pitch));
            Yaw = RunSafe(() => imu.Yaw.DecimalValue, nameof(Yaw));
            YawRef = RunSafe(() => imu.YawRef, nameof(YawRef));
        }
        else
        {
            Roll = Pitch = Yaw = 0;
            YawRef = YawReference.Unavailable;
        }
    }

    /// <summary>
    /// Old method of reading gps data
    /// </summary>
    /// <param name="image"></param>
    private void InitGpsDataOld(RawImage image)
    {
        GpsData? gpsData = null;
        try
        {
            gpsData = image.GetGpsData();
        }
        catch (Exception ex)
        {
            Logger.LogError($"{nameof(ImageMetaData)}: failed getting gps data from raw image. " + ex.Message);
        }

        if (gpsData != null)
        {
            Latitude = RunSafe(() => gpsData.LatitudeAsDecimal, nameof(Latitude));
            Longitude = RunSafe(() => gpsData.LongitudeAsDecimal, nameof(Longitude));
            Altitude = RunSafe(() => gpsData.AltitudeMeters.DecimalValue, nameof(Altitude));
            GpsTimeStampUTC = RunSafe(() => GpsDateTimeUTC(gpsData.GpsDateTimeStamp), nameof(GpsTimeStampUTC));
        }
        else
        {
            Latitude = Longitude = Altitude = 0;
            GpsTimeStampUTC = DateTime.MinValue;
        }
    }

    /// <summary>
    /// Re-read GpsData to update EventStore
    /// </summary>
    /// <param name="image"></param>
    public bool ReInitGpsData(RawImage image)
    {
        try
        {
            MetaDataBase metaData = new MetaDataBase(image);
            InitGpsData(image, metaData);
            return true;
        }
        catch (Exception ex)
        {
            Logger.LogWarning("Unable to re-read GpsData. Exception: " + ex.Message);
            return false;
        }
    }

    private void InitGpsData(RawImage image, MetaDataBase metaData)
    {
        // for historic reasons we populate Latitude, Longitude and Altitude from the same method
        // that we use for EventStore
        InitGpsDataOld(image);

        // The same flag is reused for each lookup, so it only ever reflects the most recent call.
        bool error;

        // Getting Lat, Lon and Elevation perferably from different MetaData perhaps
        Latitude = MetaDbUtilities.GetTagBlobValueAsDouble(metaData, "ixdevik:0x0500", out error, Latitude);
        Longitude = MetaDbUtilities.GetTagBlobValueAsDouble(metaData, "ixdevik:0x0501", out error, Longitude);
        float elevation = MetaDbUtilities.GetTagBlobValueAsFloat(metaData, "ixdevik:0x0502", out error, 0);
        if (error || elevation == 0)
        {
            // Failing to get a good Elevation (or this was 0, perhaps this should be fixed later too)
            // we use the old value from the old lookup method
        }
        else
        {
            // Still in experimental tag under: "ixdevik:0x0502" we have proper values
            Altitude = elevation;
        }

        // we read all the new gpstags in an attempt to avoid re-reading potential modified EXIF data
        // GPS time seems to be Coordinated Universal Time since Jan 1, 1970 in ms

        bool hasGoodDate = false;

        uint gpsWeek = MetaDbUtilities.GetTagBlobValueAsUInt(metaData, "ixdevik:0x0504", out error, 0);
        double gpsWeekSecs = MetaDbUtilities.GetTagBlobValueAsDouble(metaData, "ixdevik:0x0505", out error, 0);

        // Week and seconds are only trusted when both are non-zero. Every later check uses the
        // same rule.
        if (gpsWeek > 0 && gpsWeekSecs != 0)
        {
            if (GpsTimeIsUTC)
            {
                // Slightly modify the reading symmetrically (MajigGPSParser::extractGpsWeek) so that the reading is done as UTC (not GPS) without losing the information from the sensor.
                UtcToGps(ref gpsWeek, ref gpsWeekSecs);
            }

            ulong tag = MetaDbUtilities.GetTagBlobValueAsULong(metaData, "ixdevik:0x0503", out error, 0);

            if (tag != 0)
            { // We have a timestamp
                // The tag holds milliseconds since the Unix epoch. For example, a value of 1000
                // gives 1970-01-01 00:00:01 UTC.
                GpsTimeStampUTC = DateTime.UnixEpoch + TimeSpan.FromMilliseconds(tag);

                // If the Unix date above is wrong then unset week and time as this could be wrong too.
                ulong uix = (ulong)DateTimeExtensions.FromUtcWeeksAndSeconds(gpsWeek, gpsWeekSecs).ToUnixMicroseconds() / 1000;
                ulong delta = uix > tag ? (uix - tag) : (tag - uix);

                // If the two sources differ by more than 1000 ms, the seconds are zeroed. That
                // fails the check below and sends the code to the timestamp-derived path. Because
                // the seconds are then 0, no sub-second fraction carries over.
                if (delta > 1000) // 1 sec
                {
                    gpsWeekSecs = 0;
                }
            }
        }

        if (gpsWeek > 0 && gpsWeekSecs != 0)
        {
            hasGoodDate = true;
        }

        // Week and seconds are derived from GpsTimeStampUTC. It was set either from the
        // millisecond tag above or from the older GPS read.
        if (!hasGoodDate && GpsTimeStampUTC != DateTime.MinValue)
        {
            DateTimeExtensions.GpsWeeksAndSeconds(GpsTimeStampUTC, out uint w, out double s);
            if (gpsWeekSecs > 0)
            { //0.000123
                // Whole seconds come from the timestamp, and the fraction comes from the sensor
                // value. For example, 12345.0 combined with a sensor value of 99.000123 gives
                // 12345.000123.
                s = Math.Truncate(s) + (gpsWeekSecs % 1);
            }

            if (gpsWeek == 0)
            { // It seems like this value can be missing
                // A stored week that disagrees with the derived one is logged, but the stored week
                // is still kept.
                gpsWeek = w;
            }
            else
            {
                if (gpsWeek != w)
                {
                    Logger.LogWarning(string.Format("Reading metadata from {0} GpsWeek mismatch: {1} {2}", GpsTimeStampUTC, gpsWeek, w));
                }
            }
            gpsWeekSecs = s;
            hasGoodDate = true;
        }

        // We haven't really managed to find a good GPS tag, so let's try with the XMP tags

        if (!hasGoodDate)
        {
            // eg. GPSDateStamp: "2014:11:12" and GPSTimeStamp: "3:57:55"
            string? xmpTsDate = MetaDbUtilities.GetTagValueAsString(metaData, "xmp:exif:GPSDateStamp");
            string? xmpTsTime = MetaDbUtilities.GetTagValueAsString(metaData, "xmp:exif:GPSTimeStamp");

            if (!(string.IsNullOrEmpty(xmpTsDate) || string.IsNullOrEmpty(xmpTsTime)))
            {
                // The XMP date uses dashes, so these formats do not match the colon-separated date
                // used further below. AssumeUniversal together with AdjustToUniversal yields a UTC
                // DateTime, even when no offset is present.
                string fulhack = xmpTsDate + " " + xmpTsTime;

                string[] formats = { "yyyy-MM-dd HH:mm:ss.ffffffzzz", "yyyy-MM-dd HH:mm:ss.ffffff" };
                if (DateTime.TryParseExact(fulhack, formats, CultureInfo.InvariantCulture,
                    DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal,
                    out DateTime ts))
                { // This is assumed to be UTC

                    if (GpsTimeIsUTC)
                    {
                        // Slightly modify the reading symmetrically (MajigGPSParser::extractGpsWeek) so that the reading is done as UTC (not GPS) without losing the information from the sensor.
                        ts = ts.AddSeconds(DateTimeExtensions.GpsLeapSeconds);
                    }

                    DateTimeExtensions.GpsWeeksAndSeconds(ts, out uint w, out double s);

                    gpsWeek = w;
                    gpsWeekSecs = s;

                    hasGoodDate = true;
                }
            }
        }

        // See if we can find the time elsewhere
        if (!hasGoodDate)
        {
            try
            {
                string xmpTsTime = MetaDbUtilities.GetTagValueAsString(metaData, "xmp:exif:GPSTimeStamp");

                // The date part of DateTimeOriginal is taken. For example, "2018:01:25
                // 04:51:42.237" gives "2018:01:25". An empty DateTimeOriginal gives "", which
                // skips the parse.
                string xmpTsDate = DateTimeOriginal.Split(' ')[0];

                if (!(string.IsNullOrEmpty(xmpTsDate) || string.IsNullOrEmpty(xmpTsTime)))
                {
                    string fulhack = xmpTsDate + " " + xmpTsTime;

                    string[] formats = { "yyyy:MM:dd HH:mm:ss.ffffffzzz", "yyyy:MM:dd HH:mm:ss.ffffff" };
                    if (DateTime.TryParseExact(fulhack, formats, CultureInfo.InvariantCulture,
                        DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal,
                        out DateTime ts))
                    { // This is assumed to be GPS

                        if (GpsTimeIsUTC)
                        {
                            // Slightly modify the reading symmetrically (MajigGPSParser::extractGpsWeek) so that the reading is done as UTC (not GPS) without losing the information from the sensor.
                            ts = ts.AddSeconds(DateTimeExtensions.GpsLeapSeconds);
                        }

                        // Unlike the XMP path above, this time is treated as GPS time and is
                        // converted without a UTC-to-GPS shift.
                        DateTimeExtensions.GpsWeeksAndSecondsFromGpsDate(ts, out uint w, out double s);

                        gpsWeek = w;
                        gpsWeekSecs = s;

                        hasGoodDate = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning("ImageMetaData: Unable to parse OriginalDate: " + ex.Message);
            }
        }

        // If no source gave a usable date, the previous GpsWeek and GpsWeekSeconds are left
        // untouched.
        if (hasGoodDate)
        {
            GpsWeek = gpsWeek;
            GpsWeekSeconds = gpsWeekSecs;
        }
    }

    /// <summary>
    /// Slightly modify the reading symmetrically (in line with MajigGPSParser::extractGpsWeek) so that the reading is done as UTC (not GPS) without losing the information from the sensor.
    /// </summary>
    /// <param name="week"></param>
    /// <param name="weekSeconds"></param>
    private static void UtcToGps(ref uint week, ref double weekSeconds)
    {
        // The pair is read as UTC, shifted forward by the leap seconds, and then re-split as GPS
        // time. The week can roll over when the seconds end up past the end of the week.
        DateTime ts = DateTimeExtensions.FromUtcWeeksAndSeconds(week, weekSeconds);
        ts = ts.AddSeconds(DateTimeExtensions.GpsLeapSeconds);
        DateTimeExtensions.GpsWeeksAndSecondsFromGpsDate(ts, out week, out weekSeconds);
    }

    /// <summary>
    /// Returns null both when the tag is absent and when reading it throws, so callers handle both
    /// cases with a single default.
    /// </summary>
    private static ImageTag? GetTag(RawImage image, TagId tagId, string fieldName)
    {
        try
        {
            if (image.TagExists(tagId))
            {
                return image.GetTag(tagId);
            }
        }
        catch (Exception ex)
        {
            Logger.LogError(ex, $"Exception during initializing of image metadata field {fieldName}.");
        }

        return null;
    }

    private static ulong TryParseHexUniqueId(string uniqueId) // unique id from camera is hexadecimal. 0x05FF00G2181DB116 (including 0x)
    {
        if (string.IsNullOrEmpty(uniqueId))
        {
            return 0;
        }

        string s = uniqueId;
        // Only the last 8 characters are parsed. For example, "0x1234ABCD5678EF90" gives
        // 0x5678EF90. Shorter ids are parsed whole.
        if (s.Length > 8)
        {
            s = s.Remove(0, s.Length - 8);
        }
        // A failed parse leaves the result at 0.
        _ = ulong.TryParse(s, NumberStyles.HexNumber, null, out ulong capTime);
        return capTime;
    }

    /// <summary>
    /// Logs the exception and returns the fallback, which is default(T) unless one is given.
    /// </summary>
    private static T RunSafe<T>(Func<T> func, string fieldName = "?", T fallback = default!)
    {
        try
        {
            return func();
        }
        catch (Exception ex)
        {
            Logger.LogError(ex, $"Exception during initializing of image metadata field {fieldName}.");
        }

        return fallback;
    }

    private static DateTime GpsDateTimeUTC(GpsDateTimeComponents gtc)
    {
        // fix preliminary offset from GPS to UTC
        TimeSpan delta = gtc.IsGpsTime ? new TimeSpan(0, 0, -DateTimeExtensions.GpsLeapSeconds) : TimeSpan.Zero;

        // guard for day 0 (year 0001), etc
        if (gtc.HasDate)
        {
            // Whole seconds build the DateTime, and the fraction is added back as ticks. For
            // example, 42.237 s becomes 42 s plus 2,370,000 ticks.
            return (new DateTime((int)gtc.Year, (int)gtc.Month, (int)gtc.Day,
                gtc.Hours, gtc.Minutes, (int)gtc.Seconds, 0, DateTimeKind.Utc) + delta)
                    //truncated read seconds replaced with more precise value
                 .AddTicks((long)(gtc.Seconds * 1e7) % (long)1e7);
        }

        return DateTime.MinValue;
    }

    private static RawRotationAngle GetRawRotationAngle(uint orientation)
    {
        // Stored values 1 and 2 map to 90° and 270° clockwise, which is not numeric order. Keep
        // this mapping in line with whatever wrote the tag.
        switch (orientation)
        {
            case 0:
                return RawRotationAngle.Zero;
            case 1:
                return RawRotationAngle.CW90;
            case 2:
                return RawRotationAngle.CW270;
            case 3:
                return RawRotationAngle.CW180;
        }

        throw new ArgumentException($"Unsupported image orientation value {orientation}", nameof(orientation));
    }

    public string? UniqueId { get; set; }

    public int Width { get; private set; }

    public int Height { get; private set; }

    public int Iso { get; private set; }

    public double Aperture { get; private set; }

    public double ShutterSpeed { get; private set; }

    public double ExposureBias { get; private set; }

    public string Model { get; private set; } = null!;

    public EntityIDType CaptureNumber { get; private set; }

    public string? DateTimeOriginal { get; private set; }

    public double Latitude { get; private set; }

    public double Longitude { get; private set; }

    public double Altitude { get; private set; }

    /// <summary>
    /// Roll [deg]
    /// </summary>
    public double Roll { get; private set; }

    /// <summary>
    /// Pitch [deg]
    /// </summary>
    public double Pitch { get; private set; }

    /// <summary>
    /// Yaw [deg]
    /// </summary>
    public double Yaw { get; private set; }

    public uint GpsEventId { get; private set; }

    public DateTime GpsTimeStampUTC { get; private set; }

    public uint GpsWeek { get; private set; }

    public double GpsWeekSeconds { get; private set; }

    public YawReference YawRef;

    /// <summary>
    /// Camera body serial number as in exif.
    /// </summary>
    public string CameraSerialNo { get; private set; } = null!;

    /// <summary>
    /// Focal length used to take the photo. Optionally the focal length of the lens.
    /// </summary>
    public double FocalLength { get; private set; }

    /// <summary>
    /// Camera orientation at the time of capture. For backward compatibility the values are in degrees.
    /// </summary>
    public RawRotationAngle Orientation { get; private set; }

    // Orientation values letterally tied to how exif defines them: 0th row represents top side of the image, 0th column represents left side.
    public enum RawRotationAngle
    {
        /// <summary>
        /// Members carry their angle in degrees, so casting to int gives the rotation directly.
        /// </summary>
        Zero = 0,
        CW90 = 90,
        CW180 = 180,
        CW270 = 270,
    }

    public uint BlackTimeStamp { get; private set; }

    public uint CaptureTimeStamp { get; private set; }

    public double ImageFrameTemperature { get; private set; }

    public double BlackFrameTemperature { get; private set; }

    public double ImageFrameTempStart { get; private set; }

    public double ShutterTemperature { get; private set; }

    public double PixelSizeUm { get; private set; }

    public string Lens { get; private set; } = null!;

    public string Firmware { get; private set; } = null!;

    public string? Xmp;

    public string? CustomInformation { get; private set; }

    private enum RawCaptureTag
    {
        kRawCapTagImageFrameTemperature = 0x0210,
        kRawCapTagBlackFrameTemperature = 0x0211,
        kRawCapTagImageFrameTempStart = 0x0257,
        kRawCapTagLensShutterTemperature = 0x041B,
    }
}
