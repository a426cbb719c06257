using P1.ImageSdk;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using InSight.Camera.Alarms;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Service that writes ImageIdLog.txt and ExifLog.csv files containing ALL EXIF metadata.
    /// ExifLog uses comma delimiter, ImageIdLog uses tab delimiter.
    /// Supports dual mode: real-time subscription to CameraManager.ImagePreviewQueue
    /// and historical scan via CreateImageIdLog() / CreateExifLog().
    /// </summary>
    internal class ImageLogService
    {
        #region Fields

        private readonly string _imageIdLogFileName;
        private readonly string _exifLogFileName;

        private const string ImageLogFileHeader = "Week Seconds\tFilename";
        private const string ExifLogFileHeader = "Filename,GPS Event,GPS Time,Weeks:Seconds,Line Number,Number in Line,Longitude,Latitude,Altitude,Pitch,Roll,Yaw,Yaw Type,ISO,Aperture,Shutter Speed 1/#,Sensor Temp,Shutter Temp";
        private const char _delimiter = ',';
        // GPS time is offset from UTC time by the current number of leap seconds (18s for current leap)
        private const double _gpsLeapSeconds = 18.0;

        private CameraManager _cameraManager;
        private bool _enableImageIdLog = false;
        private bool _enableExifLog = false;
        private bool _isAttached = false;
        private readonly HashSet<string> _subscribedCameraIds = new();
        private readonly object _subscriptionLock = new();

        #endregion

        #region Constructor

        /// <summary>
        /// The constructor attaches to the camera manager at once, even though both enable flags
        /// start false and _isAttached stays false. Setting a flag to true later makes Update
        /// attach a second time.
        /// </summary>
        public ImageLogService(
            CameraManager cameraManager,
            string imageIdLogFileName = "ImageIdLog.txt",
            string exifLogFileName = "ExifLog.csv")
        {
            _imageIdLogFileName = imageIdLogFileName;
            _exifLogFileName = exifLogFileName;
            _cameraManager = cameraManager;
            AttachToCameraManager();
        }

        #endregion

        #region Public Methods — Historical scan

        /// <summary>
        /// Creates ImageIdLog.txt files with Week Seconds and Filename for all images.
        /// Groups images by directory and creates one log file per directory.
        /// </summary>
        /// <param name="images">Collection of ImageData objects to log</param>
        /// <param name="overwrite">Whether to overwrite existing log files with same filename</param>
        /// <returns>Report containing all results</returns>
        public ImageLogReport CreateImageIdLog(IList<InSight.Project.ImageData> images, bool overwrite = false)
        {
            var report = new ImageLogReport();

            // Group images by their directory
            var imagesByDirectory = new Dictionary<string, List<InSight.Project.ImageData>>();
            var invalidPathImages = new List<InSight.Project.ImageData>();

            foreach (var img in images)
            {
                try
                {
                    if (string.IsNullOrEmpty(img.AbsoluteRawPath))
                    {
                        invalidPathImages.Add(img);
                        continue;
                    }

                    var directory = Path.GetDirectoryName(img.AbsoluteRawPath);
                    if (string.IsNullOrEmpty(directory))
                    {
                        invalidPathImages.Add(img);
                        continue;
                    }

                    if (!imagesByDirectory.ContainsKey(directory))
                    {
                        imagesByDirectory[directory] = new List<InSight.Project.ImageData>();
                    }
                    imagesByDirectory[directory].Add(img);
                }
                catch
                {
                    // Invalid path (e.g., relative paths that Path.GetDirectoryName can't handle)
                    invalidPathImages.Add(img);
                }
            }

            // Add invalid path images to report as failures
            if (invalidPathImages.Count > 0)
            {
                report.FailedLogFiles.Add(new FailedLogFileResult
                {
                    LogFilePath = "(invalid paths)",
                    Reason = "Images with missing or invalid AbsoluteRawPath",
                    ImageCount = invalidPathImages.Count
                });
            }

            // Create log file for each directory
            foreach (var (directory, dirImages) in imagesByDirectory)
            {
                var logPath = Path.Combine(directory, _imageIdLogFileName);

                try
                {
                    // Check if file exists and overwrite is false
                    var fileExists = File.Exists(logPath);
                    // An existing log is reported as a failure for the whole directory, so none of
                    // its images are counted as written.
                    if (fileExists && !overwrite)
                    {
                        report.FailedLogFiles.Add(new FailedLogFileResult
                        {
                            LogFilePath = logPath,
                            Reason = "Log file already exists and overwrite is disabled",
                            ImageCount = dirImages.Count
                        });
                        continue;
                    }

                    // Sort images by GPS week seconds for proper ordering
                    var sortedImages = dirImages.OrderBy(img => img.MetaData?.GpsWeekSeconds ?? img.MetaData?.CaptureNumber ?? 0).ToList();

                    var sb = new StringBuilder();

                    // Add header only if file is new or overwriting
                    if (!fileExists || overwrite)
                    {
                        sb.AppendLine(ImageLogFileHeader);
                    }

                    foreach (var img in sortedImages)
                    {
                        var fileName = Path.GetFileName(img.AbsoluteRawPath);
                        // Images with no metadata are written with 0.000000 week seconds rather
                        // than being skipped.
                        var gpsWeekSeconds = img.MetaData?.GpsWeekSeconds ?? 0;
                        var line = FormatImageIdLogLine(fileName, gpsWeekSeconds);
                        sb.AppendLine(line);
                        Logger.LogDebug(line);
                    }

                    // Ensure directory exists and write file
                    Directory.CreateDirectory(directory);
                    // With overwrite set, an existing file is replaced rather than appended to.
                    // The header built above therefore appears once, at the start of the file.
                    if (fileExists && overwrite)
                    {
                        File.WriteAllText(logPath, sb.ToString());
                    }
                    else
                    {
                        File.WriteAllText(logPath, sb.ToString());
                    }

                    report.CreatedLogFiles.Add(new LogFileResult
                    {
                        LogFilePath = logPath,
                        ImageCount = sortedImages.Count
                    });
                    Logger.LogDebug($"Created/updated log file: {logPath} with {sortedImages.Count} entries");
                }
                catch (Exception ex)
                {
                    report.FailedLogFiles.Add(new FailedLogFileResult
                    {
                        LogFilePath = logPath,
                        Reason = ex.Message,
                        ImageCount = dirImages.Count
                    });
                    Logger.LogWarning($"Failed to create log file {logPath}: {ex.Message}");
                }
            }

            Logger.LogInformation($"ImageIdLog report: {report.CreatedLogFiles.Count} log files created, {report.TotalImagesWritten} images written, {report.TotalImagesFailed} images failed");
            return report;
        }

        /// <summary>
        /// Creates ExifLog.csv files with full EXIF metadata for all images.
        /// Groups images by directory and creates one log file per directory.
        /// </summary>
        /// <param name="images">Collection of ImageData objects to log</param>
        /// <param name="overwrite">Whether to overwrite existing log files with same filename</param>
        /// <returns>Report containing all results</returns>
        public ImageLogReport CreateExifLog(IList<InSight.Project.ImageData> images, bool overwrite = false)
        {
            var report = new ImageLogReport();

            // Group images by their directory
            var imagesByDirectory = new Dictionary<string, List<InSight.Project.ImageData>>();
            var invalidPathImages = new List<InSight.Project.ImageData>();

            foreach (var img in images)
            {
                try
                {
                    if (string.IsNullOrEmpty(img.AbsoluteRawPath))
                    {
                        invalidPathImages.Add(img);
                        continue;
                    }

                    var directory = Path.GetDirectoryName(img.AbsoluteRawPath);
                    if (string.IsNullOrEmpty(directory))
                    {
                        invalidPathImages.Add(img);
                        continue;
                    }

                    if (!imagesByDirectory.ContainsKey(directory))
                    {
                        imagesByDirectory[directory] = new List<InSight.Project.ImageData>();
                    }
                    imagesByDirectory[directory].Add(img);
                }
                catch
                {
                    // Invalid path (e.g., relative paths that Path.GetDirectoryName can't handle)
                    invalidPathImages.Add(img);
                }
            }

            // Add invalid path images to report as failures
            if (invalidPathImages.Count > 0)
            {
                report.FailedLogFiles.Add(new FailedLogFileResult
                {
                    LogFilePath = "(invalid paths)",
                    Reason = "Images with missing or invalid AbsoluteRawPath",
                    ImageCount = invalidPathImages.Count
                });
            }

            // Create log file for each directory
            foreach (var (directory, dirImages) in imagesByDirectory)
            {
                var logPath = Path.Combine(directory, _exifLogFileName);

                try
                {
                    // Check if file exists and overwrite is false
                    var fileExists = File.Exists(logPath);
                    if (fileExists && !overwrite)
                    {
                        report.FailedLogFiles.Add(new FailedLogFileResult
                        {
                            LogFilePath = logPath,
                            Reason = "Log file already exists and overwrite is disabled",
                            ImageCount = dirImages.Count
                        });
                        continue;
                    }

                    // Sort images by capture number for proper ordering
                    var sortedImages = dirImages.OrderBy(img => img.MetaData?.CaptureNumber ?? 0).ToList();

                    var sb = new StringBuilder();

                    // Add header only if file is new or overwriting
                    if (!fileExists || overwrite)
                    {
                        // Replace is a no-op while _delimiter is a comma. It keeps the header in
                        // step with the row format if the delimiter constant changes.
                        sb.AppendLine(ExifLogFileHeader.Replace(',', _delimiter));
                    }

                    foreach (var img in sortedImages)
                    {
                        var fileName = Path.GetFileName(img.AbsoluteRawPath);
                        // An image with null MetaData is written with its file name and empty
                        // columns, as ImageIdLog writes it with 0 week seconds.
                        var line = FormatExifLogLine(fileName, img.MetaData);
                        sb.AppendLine(line);
                        Logger.LogDebug(line);
                    }

                    // Ensure directory exists and write file
                    Directory.CreateDirectory(directory);
                    if (fileExists && overwrite)
                    {
                        File.WriteAllText(logPath, sb.ToString());
                    }
                    else
                    {
                        File.WriteAllText(logPath, sb.ToString());
                    }

                    report.CreatedLogFiles.Add(new LogFileResult
                    {
                        LogFilePath = logPath,
                        ImageCount = sortedImages.Count
                    });
                    Logger.LogDebug($"Created/updated log file: {logPath} with {sortedImages.Count} entries");
                }
                catch (Exception ex)
                {
                    report.FailedLogFiles.Add(new FailedLogFileResult
                    {
                        LogFilePath = logPath,
                        Reason = ex.Message,
                        ImageCount = dirImages.Count
                    });
                    Logger.LogWarning($"Failed to create log file {logPath}: {ex.Message}");
                }
            }

            // This message is shared with the ImageIdLog report, so log lines from the two scans
            // read the same.
            Logger.LogInformation($"ImageIdLog report: {report.CreatedLogFiles.Count} log files created, {report.TotalImagesWritten} images written, {report.TotalImagesFailed} images failed");
            return report;
        }

        /// <summary>
        /// Formats a single line for ExifLog.csv (comma delimiter, full EXIF including time)
        /// </summary>
        /// <param name="fileName">Image filename</param>
        /// <param name="metaData">Image metadata</param>
        /// <returns>Formatted log line</returns>
        private string FormatExifLogLine(string fileName, InSight.Project.ImageMetaData metaData)
        {
            // No metadata: the file name and one empty column for each other header column.
            if (metaData == null)
                return fileName + new string(_delimiter, ExifLogFileHeader.Count(c => c == ','));

            // Calculate GPS time from GpsWeek and GpsWeekSeconds
            GetWeekSeconds(metaData, out string gpsTime, out string gpsWeek);

            // Shutter speed in 1/# format (e.g., "1/500")
            // ShutterSpeed is in APEX units: TV = -log2(shutter_time_in_seconds)
            var shutterSpeedStr = "N/A";
            // An unavailable shutter value shows as NaN, which is written as "N/A" instead of
            // being converted.
            if (!double.IsNaN(metaData.ShutterSpeed))
            {
                // Calculate the shutter time denominator from the APEX value, rounded up to a multiple of ten
                int apexShutterTime = (int)Math.Pow(2, metaData.ShutterSpeed);
                // The rounding only ever goes up to the next multiple of ten. For example, an APEX
                // value of 9 gives 2^9 = 512, which becomes 520. A value of 10 gives 1024, which
                // becomes 1030. An exact 500 stays 500.
                apexShutterTime = apexShutterTime % 10 == 0 ? apexShutterTime :
                    apexShutterTime + (10 - apexShutterTime % 10);

                shutterSpeedStr = $"1/{apexShutterTime:F0}";
            }

            // All fields from EXIF (except Line Number and Number in Line which are left empty)
            return $"{fileName},{metaData.GpsEventId},{gpsTime},{gpsWeek},,," +
                   $"{metaData.Longitude:F7},{metaData.Latitude:F7},{metaData.Altitude:F6}," +
                   $"{metaData.Pitch:F2},{metaData.Roll:F2},{metaData.Yaw:F2}," +
                   $"{(metaData.YawRef == YawReference.True ? "T" : "U")},{metaData.Iso},{metaData.Aperture:F1}," +
                   $"{shutterSpeedStr},{metaData.ImageFrameTemperature:F2},{metaData.ShutterTemperature:F2}";
        }

        /// <summary>
        /// Calculates GPS time components from GpsWeek and GpsWeekSeconds.
        /// GPS time is offset from UTC by the current number of leap seconds (18s for current leap)
        /// </summary>
        /// <param name="metaData">Image metadata containing GPS week and seconds</param>
        /// <param name="gpsTime">Formatted as HH:mm:ss.fff</param>
        /// <param name="gpsWeek">Formatted as GpsWeek:GpsWeekSeconds</param>
        /// <returns>True if GPS time was successfully calculated, false if GPS data is invalid</returns>
        private bool GetWeekSeconds(InSight.Project.ImageMetaData metaData, out string gpsTime, out string gpsWeek)
        {
            // Both outputs are empty when GPS data is missing, so the EXIF row gets empty GPS Time
            // and Weeks:Seconds columns. The row itself is still written.
            gpsTime = string.Empty;
            gpsWeek = string.Empty;

            // Check if GPS data is valid (non-zero values indicate valid GPS data)
            if (metaData.GpsWeekSeconds != 0 && metaData.GpsWeek != 0)
            {
                // Convert GPS week and seconds to UTC time using P1Infrastructure.Utils.DateTimeExtensions.FromUtcWeeksAndSeconds
                DateTime utcTime = metaData.GpsWeek.FromUtcWeeksAndSeconds(metaData.GpsWeekSeconds);

                // The seconds part formats the converted time without any adjustment by
                // _gpsLeapSeconds. That constant is not referenced anywhere in this class.
                gpsTime = utcTime.ToString("HH:mm:ss.fff");
                // Example: week 2300 and 345600.5 seconds give "2300:345600.500000".
                gpsWeek = $"{metaData.GpsWeek}:{metaData.GpsWeekSeconds:F6}";
                return true;
            }

            return false;
        }
        #endregion

        #region Property Bindings

        /// <summary>
        /// Controls whether ImageIdLog files (image ID with GPS week seconds) are enabled.
        /// </summary>
        public bool EnableImageIdLog
        {
            get => _enableImageIdLog;
            set
            {
                _enableImageIdLog = value;
                Update();
            }
        }

        /// <summary>
        /// Controls whether ExifLog files (EXIF statistics) are enabled.
        /// </summary>
        public bool EnableExifLog
        {
            get => _enableExifLog;
            set
            {
                _enableExifLog = value;
                Update();
            }
        }

        private void Update()
        {
            var shouldAttach = _enableExifLog || _enableImageIdLog;
            // Attach or detach runs only when the combined state actually flips. Toggling one flag
            // while the other stays on leaves the subscriptions as they are.
            if (shouldAttach == _isAttached)
                return;

            _isAttached = shouldAttach;
            if (shouldAttach)
            {
                AttachToCameraManager();
            }
            else
            {
                DetachFromCameraManager();
            }
        }
        #endregion

        #region Real-time attach — subscribe to CameraManager.ImagePreviewQueue

        private void AttachToCameraManager()
        {
            if (_cameraManager == null)
                return;

            _cameraManager.CameraListChangedEvent += OnCameraListChanged;
            // The current camera list is applied straight away so that cameras which existed
            // before the event hookup are also subscribed.
            OnCameraListChanged(_cameraManager.CameraList);
            Logger.LogInformation("ImageLogService: Attached to CameraManager for real-time logging");
        }

        private void DetachFromCameraManager()
        {
            if (_cameraManager == null)
                return;

            lock (_subscriptionLock)
            {
                // A copy is iterated so the set can be cleared afterwards. Cameras no longer in
                // the list cannot be unsubscribed here, because their proxy cannot be looked up.
                foreach (var cameraId in _subscribedCameraIds.ToList())
                {
                    if (_cameraManager.CameraList.TryGetValue(cameraId, out var camera))
                    {
                        if (camera.ImagePreviewQueue != null)
                            camera.ImagePreviewQueue.PreviewReady -= OnPreviewReady;
                    }
                }
                _subscribedCameraIds.Clear();
            }

            _cameraManager.CameraListChangedEvent -= OnCameraListChanged;
            Logger.LogInformation("ImageLogService: Detached from CameraManager");
        }

        private void OnCameraListChanged(ConcurrentDictionary<string, CameraProxy> cameraList)
        {
            if (cameraList == null)
                return;

            lock (_subscriptionLock)
            {
                // The set of ids lets cameras that have left the list be found by set difference
                // below.
                var currentCameraIds = new HashSet<string>(cameraList.Keys);

                foreach (var (cameraId, camera) in cameraList)
                {
                    // A camera whose queue is still null is not recorded. It is retried on the
                    // next list change.
                    if (!_subscribedCameraIds.Contains(cameraId) && camera.ImagePreviewQueue != null)
                    {
                        // The handler runs on the queue's background consumer thread, not the UI
                        // thread.
                        camera.ImagePreviewQueue.PreviewReady += OnPreviewReady;
                        _subscribedCameraIds.Add(cameraId);
                        Logger.LogDebug($"ImageLogService: Subscribed to camera {cameraId}");
                    }
                }

                // Removed cameras are absent from cameraList by definition, so the TryGetValue
                // below usually fails. Their handler stays attached to the old queue; only the id
                // is forgotten.
                var cameraIdsToRemove = _subscribedCameraIds.Except(currentCameraIds).ToList();
                foreach (var cameraId in cameraIdsToRemove)
                {
                    if (cameraList.TryGetValue(cameraId, out var camera))
                    {
                        if (camera.ImagePreviewQueue != null)
                            camera.ImagePreviewQueue.PreviewReady -= OnPreviewReady;
                    }
                    _subscribedCameraIds.Remove(cameraId);
                    Logger.LogDebug($"ImageLogService: Unsubscribed from camera {cameraId}");
                }
            }
        }

        private void OnPreviewReady(PreviewReadyEventArgs args)
        {
            if (args == null || string.IsNullOrEmpty(args.FilePath))
                return;

            // Exclude AE images from logging
            if (args.CaptureContext.IsAutoExposure)
                return;

            // Run ImageIdLog and ExifLog independently — either can be enabled without the other
            CreateImageIdLogEntry(args);
            CreateExifLogEntry(args);
        }

        private void CreateImageIdLogEntry(PreviewReadyEventArgs args)
        {
            if (!_enableImageIdLog)
                return;

            try
            {
                var folder = Path.GetDirectoryName(args.FilePath);
                if (string.IsNullOrEmpty(folder))
                    return;

                var fileName = Path.GetFileName(args.FilePath);
                var gpsWeekSeconds = args.GpsWeekSeconds;

                // An entry with no GPS time is still written, as roughly 0. The alarm only flags
                // it.
                if (gpsWeekSeconds < 0.1)
                {
                    // CameraList is read directly; it would throw if the manager were null, which
                    // AttachToCameraManager tolerates. The outer catch absorbs that.
                    if (_cameraManager.CameraList.TryGetValue(args.CameraId, out var camera))
                    {
                        camera.AlarmList.AddAlarm(AlarmId.ImageLogEntryFailed, true, "No ImageLog entry, no GPS data in image");
                    }
                }
                AppendImageIdLogEntry(folder, fileName, gpsWeekSeconds);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"ImageLogService: Failed to log image {args.FilePath}: {ex.Message}");
            }
        }

        private void AppendImageIdLogEntry(string folder, string fileName, double gpsWeekSeconds)
        {
            var logPath = Path.Combine(folder, _imageIdLogFileName);

            try
            {
                Directory.CreateDirectory(folder);

                bool fileExists = File.Exists(logPath);
                var sb = new StringBuilder();

                // The header is written only when the file does not exist yet. Concurrent writers
                // from several cameras into one folder could both see it missing.
                if (!fileExists)
                {
                    sb.AppendLine(ImageLogFileHeader);
                }

                sb.AppendLine(FormatImageIdLogLine(fileName, gpsWeekSeconds));
                File.AppendAllText(logPath, sb.ToString());

                Logger.LogDebug($"ImageLogService: Logged {fileName} to {logPath}");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"ImageLogService: Failed to append to {logPath}: {ex.Message}");
            }
        }

        private static string FormatImageIdLogLine(string fileName, double gpsWeekSeconds)
        {
            // Example: 345600.5 seconds and "IMG_0001.IIQ" give "345600.500000\tIMG_0001.IIQ".
            return $"{gpsWeekSeconds:F6}\t{fileName}";
        }
        private void CreateExifLogEntry(PreviewReadyEventArgs args)
        {
            if (!_enableExifLog)
                return;

            try
            {
                var folder = Path.GetDirectoryName(args.FilePath);
                if (string.IsNullOrEmpty(folder))
                    return;

                var fileName = Path.GetFileName(args.FilePath);

                AppendExifLogEntry(folder, fileName, args);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"ImageLogService: Failed to log image {args.FilePath}: {ex.Message}");
            }
        }

        private void AppendExifLogEntry(string folder, string fileName, PreviewReadyEventArgs args)
        {
            var logPath = Path.Combine(folder, _exifLogFileName);

            try
            {
                Directory.CreateDirectory(folder);

                bool fileExists = File.Exists(logPath);
                var sb = new StringBuilder();

                if (!fileExists)
                {
                    // The real-time path writes the raw header without the delimiter Replace that
                    // the historical scan applies. Both are identical while the delimiter is a
                    // comma.
                    sb.AppendLine(ExifLogFileHeader);
                }

                sb.AppendLine(FormatExifLogLine(fileName, args.MetaData));
                File.AppendAllText(logPath, sb.ToString());

                Logger.LogDebug($"ImageLogService: Logged {fileName} to {logPath}");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"ImageLogService: Failed to append to {logPath}: {ex.Message}");
            }
        }

        #endregion
    }

    #region Report Classes

    internal class LogFileResult
    {
        public string LogFilePath { get; init; }

        public int ImageCount { get; init; }
    }

    internal class FailedLogFileResult
    {
        public string LogFilePath { get; init; }

        public string Reason { get; init; }

        public int ImageCount { get; init; }
    }

    internal class ImageLogReport
    {
        public List<LogFileResult> CreatedLogFiles { get; } = new List<LogFileResult>();

        public List<FailedLogFileResult> FailedLogFiles { get; } = new List<FailedLogFileResult>();

        public int TotalImagesWritten => CreatedLogFiles.Sum(f => f.ImageCount);

        public int TotalImagesFailed => FailedLogFiles.Sum(f => f.ImageCount);
    }

    #endregion
}
