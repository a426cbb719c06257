/*
 * Turns raw camera files into downscaled WPF preview bitmaps and into full-resolution JPEG or TIFF
 * output files, and writes and processes JSON sidecars. Previews run one at a time on the thread
 * pool: ProcessToBitmapSource keeps at most one waiting job, ProcessToPreview rejects while
 * anything runs, and StartJob chains straight into the waiting job when it finishes. Project
 * processing runs either through DistributedProcessManager or locally one file at a time through
 * ProcessFile. The two in-progress flags keep previews and project runs apart, and
 * ProcessPreviewsEvent, ProcessProjectEvent and the started and ended events report their state to
 * subscribers.
 */
using P1.ImageSdk;
using P1Infrastructure;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Imaging;
using InSight.Calibrations;
using InSight.Definitions;
using InSight.Process.SideCar;
using InSight.Project;
using InSight.UiStatusBar;
using InSight.Utilities;
using P1WindowsFoundation.UiProgressBar;
using InSight.Process.UiProcess;

namespace InSight.Process
{
    internal class ProcessManager
    {
        /// <summary>
        /// Outcome of ProcessToPreview: Started means a job was queued on the thread pool, Rejected
        /// means other work was running and nothing was queued, and Failed means an exception was
        /// caught and logged before any job started.
        /// </summary>
        public enum ProcessResult
        {
            Started,
            Rejected,
            Failed
        };

        /// <summary>
        /// Backing value for ProcessPreviewsInProgress, read and written only under
        /// _processingLock.
        /// </summary>
        private bool _processingInProgress;
        /// <summary>
        /// Holds at most one waiting preview job. A newer request replaces an older one that has
        /// not started, so only the latest request runs after the current one. Guarded by
        /// _lockPendingProcessJob.
        /// </summary>
        private ProcessJob _pendingProcessJob;
        /// <summary>
        /// Number of StartJob conversions inside the image SDK at the same moment. It is used only
        /// to log when a second conversion overlaps the first.
        /// </summary>
        private long _processCount;
        private readonly GeometricCalibrationManager _geometricCalibrationManager;
        private readonly DistributedProcessManager _distributedProcessManager;
        private object _lock = new object();
        private object _lockPendingProcessJob = new object();

        /// <summary>
        /// Factory for the cancelable progress bar used by the project and sidecar runs. Those
        /// methods call it without a null check, so it must be set before they run. The Action
        /// passed in is run when the user cancels.
        /// </summary>
        public Func<string, Action, ICancelableProgressBar> CreateProgressBarDelegate = null;

        /// <summary>
        /// Set while a preview job runs or is waiting to be chained. ProcessFile and ProcessProject
        /// refuse to start while it is true.
        /// </summary>
        public bool ProcessPreviewsInProgress
        {
            get
            {
                bool processing;
                lock (_processingLock)
                {
                    processing = _processingInProgress;
                }
                return processing;
            }
            private set
            {
                // The flag changes under the lock, but the event fires after the lock is released,
                // so handlers never run while _processingLock is held. Setting the same value
                // twice raises nothing.
                bool changed = false;
                lock (_processingLock)
                {
                    changed = value != _processingInProgress;
                    _processingInProgress = value;
                }
                if (changed)
                {
                    ProcessPreviewsEvent?.Invoke(value);
                }
            }
        }

        public event Action<bool> ProcessPreviewsEvent;
        public event Action<ImageData> ProcessStartedEvent;
        public event Action<ImageData> ProcessEndedEvent;
        public event Action<bool> ProcessProjectEvent;

        /// <summary>
        /// Re-raises the distributed manager's start and end events through this class's own
        /// events. Subscribers therefore see per-image progress from both the local and the
        /// distributed path.
        /// </summary>
        public ProcessManager(DistributedProcessManager distributedProcessManager, GeometricCalibrationManager geometricCalibrationManager, Func<string, Action, ICancelableProgressBar> createProgressBarDelegate)
        {
            _distributedProcessManager = distributedProcessManager;
            _geometricCalibrationManager = geometricCalibrationManager;
            CreateProgressBarDelegate = createProgressBarDelegate;

            distributedProcessManager.ProcessStartedEvent += (imageData) => ProcessStartedEvent?.Invoke(imageData);
            distributedProcessManager.ProcessEndedEvent += (imageData) => ProcessEndedEvent?.Invoke(imageData);
        }

        /// <summary>
        /// Builds a preview whose long edge is 640 pixels and hands it to onCompletion on a
        /// thread-pool thread. Unlike ProcessToBitmapSource it never queues: it rejects when a
        /// preview or a project run is already active.
        /// </summary>
        public ProcessResult ProcessToPreview(string fileName, ConvertConfig inputConvertConfig, Action<BitmapSource> onCompletion)
        {
            RawImage rawImage;
            try
            {
                // Works on a clone so that switching off geometric correction does not change the
                // caller's config.
                ConvertConfig convertConfig = inputConvertConfig.Clone();
                convertConfig.GeometricCorrectionEnabled = false;
                convertConfig.GeometricCorrectionCompensationEnabled = false;

                rawImage = new RawImage(fileName);
                double longEdgePixelLength = Math.Max(rawImage.Height, rawImage.Width); //Account for if photo was rotated while shooting
                const double previewLength = 640.0;
                // For example, an 8000 x 6000 raw gives 640 / 8000 = 0.08, so the output is 640 x
                // 480. An upright 6000 x 8000 raw gets the same scale because the larger side is
                // used.
                double scale = previewLength / longEdgePixelLength;
                convertConfig.SetOutputScale(scale);

                convertConfig.SetOutputFormat(BitmapFormat.RGB24);

                // The completion callback disposes the raw image only when onCompletion is
                // present. It ignores the tag, scale, histogram and message arguments.
                ProcessJob job = new ProcessJob(rawImage, convertConfig,
                (source, tag, scaleFactor, arg3, message) =>
                {
                    if (onCompletion != null)
                    {
                        rawImage.Dispose();
                        onCompletion(source);
                    }
                }, null, null);

                // The check and the set happen under the same lock as StartJob's hand-off, so two
                // callers cannot both see the flag as false.
                lock (_lockPendingProcessJob)
                {
                    if (ProcessPreviewsInProgress || ProcessingProjectInProgress)
                    {
                        rawImage.Dispose();
                        return ProcessResult.Rejected;
                    }

                    ProcessPreviewsInProgress = true;
                }

                P1Infrastructure.Logging.Logger.LogDebug("Generate preview for " + fileName);
                StartJob(job);
                return ProcessResult.Started;
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Error during preview generation: " + ex.Message);
                return ProcessResult.Failed;
            }
        }

        /// <summary>
        /// Wraps the bundle-based overload for a caller that wants one histogram. It requests only
        /// histogramStage and passes on that stage's histogram, or null when the bundle is null or
        /// lacks that stage. updateHistogram is not read here.
        /// </summary>
        public bool ProcessToBitmapSource(RawImage rawImage, ConvertConfig inputConvertConfig,
            Action<BitmapSource, object, double, Histogram, string> onCompletion, object tag = null,
            HistogramStage histogramStage = HistogramStage.AfterProjection, bool updateHistogram = false)
        {
            return ProcessToBitmapSource(rawImage, inputConvertConfig, (bitmap, processTag, scale, histogramBundle, errorMessage) =>
            {
                Histogram histogram = null;
                bool foundHistogram = histogramBundle?.TryGetHistogram(histogramStage, out histogram) ?? false;
                onCompletion?.Invoke(bitmap, processTag, scale, histogram, errorMessage);
            }, tag, new List<HistogramStage>() { histogramStage });
        }

        /// <summary>
        /// Returns true when the job started at once. It returns false when rawImage is null or
        /// when a preview is already running. In that case the job is stored as the pending job,
        /// replacing any earlier one, which will then never run or call back.
        /// </summary>
        public bool ProcessToBitmapSource(RawImage rawImage, ConvertConfig inputConvertConfig,
            Action<BitmapSource, object, double, HistogramBundle, string> onCompletion, object tag = null,
            List<HistogramStage> histogramStages = null)
        {
            if (rawImage == null)
            {
                return false;
            }

            var convertConfig = inputConvertConfig.Clone();
            convertConfig.GeometricCorrectionEnabled = false;
            convertConfig.GeometricCorrectionCompensationEnabled = false;

            var job = new ProcessJob(rawImage, convertConfig, onCompletion, tag, histogramStages);
            // The output format is forced to RGB24 because StartJob builds an Rgb24 BitmapSource
            // from the raw bytes.
            job.ConvertConfig.SetOutputFormat(BitmapFormat.RGB24);

            lock (_lockPendingProcessJob)
            {
                if (ProcessPreviewsInProgress)
                {
                    Logger.LogDebug($"Processing already in progress");
                    // skipped is true when an older pending job is being dropped in favour of this
                    // one.
                    bool skipped = _pendingProcessJob != null;
                    _pendingProcessJob = job;
                    Logger.LogDebug($"Job queued, skip={skipped}");

                    return false;
                }

                ProcessPreviewsInProgress = true;
            }
            StartJob(job);
            return true;
        }

        /// <summary>
        /// Innermost lock. The setter of ProcessPreviewsInProgress takes it while
        /// _lockPendingProcessJob may already be held, so that order must stay the same to avoid
        /// deadlock.
        /// </summary>
        private readonly object _processingLock = new object();
        /// <summary>
        /// Runs one conversion on the thread pool. On success or failure it either takes the
        /// pending job or clears the in-progress flag, then calls the job's callback on the pool
        /// thread. The finally block starts the taken job, so queued requests run one after another
        /// without the flag ever dropping to false in between.
        /// </summary>
        private void StartJob(ProcessJob job)
        {
            Task.Run(() =>
            {
                ProcessJob nextJob = null;
                double scale = 1.0;
                try
                {
                    Stopwatch sw = Stopwatch.StartNew();
                    if (Interlocked.Increment(ref _processCount) > 1)
                    {
                        P1Infrastructure.Logging.Logger.LogDebug("ImageSDK invoked twice");
                    }

                    // Histograms have to be requested before Convert so they can be read back
                    // afterwards with GetHistogramStage.
                    if (job.HistogramStages != null)
                    {
                        foreach (HistogramStage histogramStage in job.HistogramStages)
                        {
                            job.RawImage.RequestHistogram(histogramStage, 512);
                        }
                    }

                    IBitmapImage bitmapImage = job.RawImage.Convert(job.ConvertConfig);

                    HistogramBundle histogramBundle = null;
                    if (job.HistogramStages != null)
                    {
                        var histograms = new Dictionary<HistogramStage, Histogram>();
                        Histogram tempHistogram = null;
                        foreach (HistogramStage histogramStage in job.HistogramStages)
                        {
                            // tempHistogram is passed by ref each time. Each dictionary entry
                            // holds whatever object the SDK leaves there for that stage.
                            job.RawImage.GetHistogramStage(ref tempHistogram, histogramStage);
                            histograms[histogramStage] = tempHistogram;
                        }
                        histogramBundle = new HistogramBundle(histograms);
                    }
                    Interlocked.Decrement(ref _processCount);

                    Bitmap bitmap = new Bitmap(bitmapImage);

                    // The bitmap is built at 96 DPI with Rgb24 pixels, which matches the RGB24
                    // output format every job gets. Freeze makes the bitmap readable from the UI
                    // thread even though it was created on a pool thread.
                    var bitmapSource = System.Windows.Media.Imaging.BitmapSource.Create(bitmap.Width, bitmap.Height,
                        96f, 96f, System.Windows.Media.PixelFormats.Rgb24, null, bitmap.Data.ToArray(),
                        bitmap.Stride);
                    bitmapSource.Freeze();

                    // Scale stays 1.0 unless the config carries an output scale factor, such as
                    // the 640-pixel preview scale.
                    if (job.ConvertConfig.OutputScaleFactor != null)
                    {
                        scale = job.ConvertConfig.OutputScaleFactor.Value;
                    }

                    // The hand-off happens before the callback. A request made from inside the
                    // callback then sees either the chained job or a cleared flag, and is queued
                    // or started to match.
                    lock (_lockPendingProcessJob)
                    {
                        if (_pendingProcessJob != null)
                        {
                            nextJob = _pendingProcessJob;
                            _pendingProcessJob = null;
                        }
                        else
                        {
                            // No job is waiting, so preview work ends here and
                            // ProcessPreviewsEvent(false) fires.
                            ProcessPreviewsInProgress = false;
                        }
                    }

                    job.OnCompletion(bitmapSource, job.Tag, scale, histogramBundle, "");
                    bitmap.Dispose();

                    sw.Stop();
                    Logger.LogDebug($"Process time: {sw.ElapsedMilliseconds}ms");
                }
                catch (Exception ex)
                {
                    string message = Strings.Lookup("Generic", "Unable to process.") + " " + ex.Message;
                    Logger.LogWarning(message);
                    StatusBar.Status(message);

                    // The exception may come after the decrement above, so the count is lowered
                    // only when it is still positive, which keeps it from going below zero.
                    if (Interlocked.Read(ref _processCount) > 0)
                    {
                        Interlocked.Decrement(ref _processCount);
                    }

                    lock (_lockPendingProcessJob)
                    {
                        if (_pendingProcessJob != null)
                        {
                            nextJob = _pendingProcessJob;
                            _pendingProcessJob = null;
                        }
                        else
                        {
                            ProcessPreviewsInProgress = false;
                        }
                    }

                    // On failure the callback gets a null bitmap, a null histogram bundle and the
                    // localized error message. The success path passes an empty string instead.
                    job.OnCompletion(null, job.Tag, scale, null, message);
                }
                finally
                {
                    // ProcessPreviewsInProgress is already true at this point because it was not
                    // cleared when nextJob was taken. Setting it again raises no event.
                    if (nextJob != null)
                    {
                        ProcessPreviewsInProgress = true;
                        StartJob(nextJob);
                    }
                }
            });
        }

        /// <summary>
        /// Runs ProcessProject on the thread pool. Task.Run with a Task-returning delegate unwraps
        /// it, so the await lasts until the whole asynchronous project run has finished.
        /// </summary>
        public async Task ProcessAsync(ProjectData project, ProcessRecipe processRecipe, List<ImageData> imageList = null)
        {
            if (project == null)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            await Task.Run(() =>
            {
                return ProcessProject(project, processRecipe, imageList);
            });
        }

        /// <summary>
        /// Checks only the output location settings for the given image. It returns false when both
        /// the root directory and the resolved folder name are empty. When outputs go next to the
        /// sources, the root is the source folder plus JPG or TIFF, which is never empty, so the
        /// check passes.
        /// </summary>
        private bool CheckRecipe(ProcessRecipe processRecipe, ImageData imageData)
        {
            string rootOutputDir = "";
            string fileName = imageData.AbsoluteRawPath;

            string fileFolder = Path.GetDirectoryName(fileName);
            if (processRecipe.PlaceOutputFilesWithSourceFiles)
            {
                if (processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
                {
                    rootOutputDir = fileFolder + Path.DirectorySeparatorChar + "JPG";
                }
                else
                {
                    rootOutputDir = fileFolder + Path.DirectorySeparatorChar + "TIFF";
                }
            }
            else
            {
                rootOutputDir = processRecipe.DestinationRootDirectory;
            }
            var folderName = processRecipe.FolderNameService.GetResolvedString(new TokenPathBuildingService.FileNameParamsImpl(imageData));

            if (string.IsNullOrEmpty(rootOutputDir) && string.IsNullOrEmpty(folderName)) return false;
            return true;
        }

        /// <summary>
        /// Set during project and sidecar runs. While it is true, ProcessToPreview rejects new
        /// previews.
        /// </summary>
        public bool ProcessingProjectInProgress { get; set; }

        public bool EnableDistributedProcessing { get; set; }
        public DistributedProcessManager DistributedProcessManager => _distributedProcessManager;
        private readonly OverwriteAskViewModel _overwriteAskViewModel = new OverwriteAskViewModel();

        /// <summary>
        /// Receives the image list and processes every item, either locally or through the distributed process manager
        /// </summary>
        private async Task ProcessProject(ProjectData project, ProcessRecipe processRecipe, List<ImageData> imageList = null)
        {
            if (project == null)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            if (processRecipe == null)
            {
                Logger.LogDebug("No process recipe");
                return;
            }

            if (CheckIfPreviewsInProgress()) return;

            IList<ImageData> workingImageList = imageList;
            if (imageList == null)
            {
                workingImageList = project.GetImages(true);
            }

            if (workingImageList.Count == 0)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            if (!CheckRecipe(processRecipe, workingImageList[0]))
            {
                string caption = Strings.Lookup("Generic", "Processing");
                string message = Strings.Lookup("Generic", "Root directory and folder are both empty\n\nPlease specify at least one of them in the output settings");
                PopupMessage.Show(MessageNumber.NoMessageNumber, caption, message);
                return;
            }

            // From here until the end, ProcessingProjectInProgress is true. The flag and
            // ProcessProjectEvent are reset only after the progress bar closes.
            ProcessingProjectInProgress = true;
            ProcessProjectEvent?.Invoke(true);

            bool cancel = false;
            int statusId = -1;
            // The cancel callback comes from the progress bar. It sets the local flag, stops the
            // distributed manager and posts a "Cancelling" status. The status id is kept so the
            // loop can complete that entry once it actually stops.
            ICancelableProgressBar progress = CreateProgressBarDelegate("Processing", () =>
            {
                cancel = true;
                _distributedProcessManager.Cancel = true;
                statusId = StatusBar.Status(Strings.Lookup("Generic", "Cancelling in progress"));
            });
            progress.SetMax(workingImageList.Count);
            progress.SetTextAndProgress("Clear processing mark for all images", 0);
            // Every image in the working list is reset first, so results from an earlier pass do
            // not count as done for this one.
            foreach (ImageData item in workingImageList)
            {
                item.IsProcessed = false; // if processed in a prior pass, mark unprocessed to run again
                item.ErrorMessage = "";
                item.FailedProcessing = false;
            }
            progress.SetTextAndProgress("", 0);

            if (EnableDistributedProcessing)
            {
                // await here, otherwise DistributedProcessManager code will not get to do anything
                await _distributedProcessManager.ProcessAsync(project, processRecipe, imageList, progress);
                if (cancel && statusId != -1)
                {
                    StatusBar.Completed(statusId, null);
                    statusId = -1;
                }
            }
            else
            {
                // Set once per local batch, before any ProcessFile call consults ShallWeProceed
                // for an existing output file.
                _overwriteAskViewModel.NeedToAskUser = true;
                // not done in parallel to ensure we can build IIQ, which writes temp files
                foreach (ImageData imageData in workingImageList)
                {
                    // Cancellation is checked between files, never during one. When the cancel
                    // status was posted, it is marked completed before leaving the loop.
                    if (cancel)
                    {
                        if (statusId == -1)
                        {
                            break;
                        }

                        StatusBar.Completed(statusId, null);
                        statusId = -1;
                        break;
                    }

                    progress.UpdateProgress(0, imageData.Name ?? "");

                    bool fileCancelled = false;
                    bool processed = false;
                    (processed, fileCancelled) = await ProcessFile(imageData.AbsoluteRawPath, processRecipe, imageData);

                    // ProcessFile reports cancelled when the output folder cannot be written or
                    // when the user declines the overwrite prompt. Either case ends the batch at
                    // the next iteration.
                    cancel |= fileCancelled;
                    if (!processed)
                    {
                        StatusBar.Status("Error: " + Path.GetFileName(imageData.AbsoluteRawPath) + " " + imageData.ErrorMessage);
                    }

                    progress.UpdateProgress(1, imageData.Name ?? "");
                }
            }

            progress.Close();

            ProcessingProjectInProgress = false;
            ProcessProjectEvent?.Invoke(false);
        }

        /// <summary>
        /// Shows a blocking popup and returns true when a preview is running. Callers abort their
        /// work without side effects.
        /// </summary>
        private bool CheckIfPreviewsInProgress()
        {
            if (ProcessPreviewsInProgress)
            {
                string caption = Strings.Lookup("Generic", "Processing");
                string message = Strings.Lookup("Generic", "Preview generation in progress\n\nPlease pause preview generation before processing");
                PopupMessage.Show(MessageNumber.NoMessageNumber, caption, message);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Process this specific image file
        /// </summary>
        public async Task<(bool processed, bool cancelled)> ProcessFile(string fileName,
            ProcessRecipe processRecipe, ImageData imageData)
        {
            if (CheckIfPreviewsInProgress()) return (false, false);

            if (processRecipe == null)
            {
                Logger.LogDebug("No process recipe");
                return (false, false);
            }

            try
            {
                string folder = Path.GetDirectoryName(fileName);
                Logger.LogDebug("folder: " + folder);

                string rootOutputDir = "";
                // Uses the same location rule as CheckRecipe: a JPG or TIFF subfolder next to the
                // source, or the recipe's destination root.
                if (processRecipe.PlaceOutputFilesWithSourceFiles)
                {
                    if (processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
                    {
                        rootOutputDir = folder + Path.DirectorySeparatorChar + "JPG";
                    }
                    else
                    {
                        rootOutputDir = folder + Path.DirectorySeparatorChar + "TIFF";
                    }
                }
                else
                {
                    rootOutputDir = processRecipe.DestinationRootDirectory;
                }

                var resolvedFolder = processRecipe.FolderNameService.GetResolvedString(new TokenPathBuildingService.FileNameParamsImpl(imageData));
                var resolvedFileName = processRecipe.FileNameService.GetResolvedString(new TokenPathBuildingService.FileNameParamsImpl(imageData));

                string outputExtension = processRecipe.FileTypeToExtension();
                // Path.Join leaves out empty parts without adding extra separators. For example,
                // root "out", folder "A" and name "img" with extension "jpg" give out/A/img.jpg,
                // and an empty folder gives out/img.jpg.
                string actualOutputFilename = Path.Join(rootOutputDir, resolvedFolder, $"{resolvedFileName}.{outputExtension}");
                string outputDestinationFolder = Path.Join(rootOutputDir, resolvedFolder);

                bool outputFolderIsWritable = true;
                string reason = string.Empty;
                // The folder is created first and then probed for write access. The probe's reason
                // text is passed through Strings.Lookup before it is shown.
                try
                {
                    CreateDirectoryIfItDoesNotExist(outputDestinationFolder);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"Unable to create output folder {resolvedFolder} in {rootOutputDir}. Exception: {ex.Message}");
                    outputFolderIsWritable = false;
                    reason = "Unable to create folder";
                }

                if (outputFolderIsWritable)
                {
                    outputFolderIsWritable = outputFolderIsWritable && FileUtility.IsFolderWritable(outputDestinationFolder, out reason);
                }

                if (!outputFolderIsWritable)
                {
                    StringBuilder sb = new StringBuilder();
                    sb.AppendLine(Strings.Lookup("Generic", "Destination folder cannot be written to"));
                    sb.AppendLine(Strings.Lookup("Generic", reason));
                    sb.AppendLine();
                    sb.AppendLine(outputDestinationFolder);
                    sb.AppendLine();
                    sb.AppendLine(Strings.Lookup("Generic", "Processing will be stopped"));
                    await PopupMessage.Show(MessageNumber.NoMessageNumber, "Processing", sb.ToString());
                    return (false, true);
                }

                Logger.LogDebug($"Processing {Path.GetFileName(fileName)} -> {Path.GetFileName(actualOutputFilename)}...");


                // When the output exists: Ask prompts the user, Skip leaves the file alone, and
                // any other mode falls through and overwrites it.
                if (File.Exists(actualOutputFilename))
                {
                    bool fileIsAlreadyProcessed = false;
                    if (processRecipe.OverwriteMode == ProcessRecipe.OverwriteModeType.Ask)
                    {
                        // A false result from ShallWeProceed stops the whole batch. A true result
                        // with OverwriteFile false skips only this file and records the existing
                        // output as its last process path.
                        if (await _overwriteAskViewModel.ShallWeProceed(actualOutputFilename))
                        {
                            if (_overwriteAskViewModel.OverwriteFile)
                            {
                                // continue with processing, outputfile will just be overwritten
                            }
                            else
                            {
                                fileIsAlreadyProcessed = true;
                                imageData.LastProcessFilePath = actualOutputFilename;
                            }
                        }
                        else
                        {
                            return (false, true);
                        }
                    }
                    else if (processRecipe.OverwriteMode == ProcessRecipe.OverwriteModeType.Skip)
                    {
                        fileIsAlreadyProcessed = true;
                    }

                    // A skipped file is marked processed with the "Already processed" message, but
                    // (false, false) is returned, so the caller also posts that message in its
                    // error status line.
                    if (fileIsAlreadyProcessed)
                    {
                        imageData.IsProcessed = true;
                        imageData.ErrorMessage = "Already processed";

                        string message = $"Skip file {actualOutputFilename} (already processed)";
                        Logger.LogDebug(message);
                        StatusBar.Status(message);

                        return (false, false);
                    }
                }

                // From here on, ProcessStartedEvent has fired, so the exception handler below also
                // fires ProcessEndedEvent to match it.
                int statusId = StatusBar.Status($"Processing {resolvedFileName}", 30);
                ProcessStartedEvent?.Invoke(imageData);
                try
                {
                    // The config is rebuilt from the recipe's serialized form for every file, so
                    // per-file changes such as calibration do not carry over to the next image.
                    ConvertConfig convertConfig = ConvertConfig.Deserialize(processRecipe.ConvertConfigSerialized);
                    switch (processRecipe.OutputFormat)
                    {
                        case ProcessRecipe.OutputFormatType.Rgb24:
                            convertConfig.SetOutputFormat(BitmapFormat.RGB24);
                            break;
                        case ProcessRecipe.OutputFormatType.Rgb48:
                            convertConfig.SetOutputFormat(BitmapFormat.RGB48);
                            break;
                        default:
                            convertConfig.SetOutputFormat(BitmapFormat.RGB24);
                            break;
                    }

                    if (processRecipe.UseExternalCalibration)
                    {
                        // Calibrations are looked up by the camera serial number of the image. If
                        // none matches, the image is marked failed and the batch continues with
                        // the next file.
                        if (_geometricCalibrationManager.CalibrationList.TryGetValue(imageData.CameraSerialNo, out GeometricCalibration calibration))
                        {
                            convertConfig.GeometricCorrectionCompensationEnabled = false; // this cancels IQM geometric calibration
                            convertConfig.SetGeometricCorrectionEnabled(true);
                            convertConfig.GeometricCorrection = (GeometricCorrection)calibration;
                        }
                        else
                        {
                            string errorMessage = "Failed processing image, no matching calibration found";
                            Logger.LogError(errorMessage + " image: " + imageData.Name);
                            imageData.ErrorMessage = errorMessage;
                            imageData.FailedProcessing = true;
                            return (false, false);
                        }
                    }

                    RawImage image = new RawImage(fileName);
                    double scaleFactor = 0.0;
                    // scaleFactor is filled in by Convert. It is used below as the JPEG
                    // focal-length override.
                    var output = image.Convert(convertConfig, ref scaleFactor);

                    // output focal length: if write to JPEG, it will be scaled down if the source is 16bit,
                    // so here we pass overWriteOutputFocalLength to reset it
                    if (processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
                    {
                        convertConfig.SetOutputFormat(BitmapFormat.RGB24);

                        // write as JPEG
                        var jpegConfig = new JpegConfig();
                        jpegConfig.quality = processRecipe.JpegQuality;
                        if (processRecipe.JpegOverwriteFocalLength)
                        {
                            // Only when the recipe asks for it does the JPEG's focal length take
                            // the scale factor reported by Convert.
                            jpegConfig.commonConfig.overWriteOutputFocalLength = scaleFactor;
                        }

                        jpegConfig.commonConfig.includeMetricCalibration = processRecipe.JpegIncludeMetricCalibration;

                        // Only Pix4d maps to DroneApps distortion parameters. None and any other
                        // value write no distortion parameters.
                        switch (processRecipe.JpegIncludeDistortionParameters)
                        {
                            case ProcessRecipe.JpegDistortionType.None:
                                jpegConfig.commonConfig.includeDistortionParameters = DistortionParamType.None;
                                break;
                            case ProcessRecipe.JpegDistortionType.Pix4d:
                                jpegConfig.commonConfig.includeDistortionParameters = DistortionParamType.DroneApps;
                                break;
                            default:
                                jpegConfig.commonConfig.includeDistortionParameters = DistortionParamType.None;
                                break;
                        }

                        image.WriteAsJpeg(actualOutputFilename, output, jpegConfig);
                    }
                    else if (processRecipe.OutputFileType == ProcessRecipe.FileType.Tiff)
                    {
                        var tiffConfig = new TiffConfig();
                        tiffConfig.commonConfig.generateNewPreview = true;
                        image.WriteAsTiff(actualOutputFilename, output, tiffConfig);
                    }
                    else
                    {
                        Logger.LogInformation("Cannot convert IIQ to IIQ yet");
                    }

                    output.Dispose();
                    image.Dispose();

                    // These results are recorded only after the writer returns. A failure in
                    // Convert or in writing skips them and leaves the earlier state in place.
                    imageData.LastProcessRecipe = processRecipe.Name;
                    imageData.LastProcessFilePath = actualOutputFilename;
                    imageData.LastProcessDateTime = DateTime.Now;
                    imageData.ErrorMessage = "";
                    imageData.IsProcessed = true;
                    imageData.FailedProcessing = false;


                    ProcessEndedEvent?.Invoke(imageData);

                    StatusBar.Completed(statusId);
                    return (true, false);
                }
                catch (Exception ex)
                {
                    string unable = Strings.Lookup("Generic", "Unable to process");
                    Logger.LogWarning($"Unable to process {fileName}. " + $"Exception: {ex.Message}");
                    StatusBar.Status($"{unable} \"{fileName}\". {ex.Message}");
                    ProcessEndedEvent?.Invoke(imageData);
                    return (false, false);
                }
            }
            catch (Exception ex)
            {
                string unable = Strings.Lookup("Generic", "Unable to process");
                Logger.LogWarning($"Unable to process {fileName}. " + $"Exception: {ex.Message}");
                StatusBar.Status($"{unable} \"{fileName}\". {ex.Message}");
                ProcessEndedEvent?.Invoke(imageData);
                return (false, false);
            }
        }

        /// <summary>
        /// Create sidecar files that can be optionally edited prior to sidecar processing
        /// </summary>
        public async Task CreateSideCarsAsync(ProjectData project, ProcessRecipe processRecipe,
            List<ImageData> imageList = null)
        {
            if (project == null)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            await Task.Run(() =>
            {
                CreateSideCars(project, processRecipe, imageList);
            });
        }

        /// <summary>
        /// Runs ProcessFromSideCars on the thread pool. Because that method is synchronous, the
        /// await lasts until SideCarProcessing.Run returns.
        /// </summary>
        public async Task ProcessFromSideCarsAsync(ProjectData project, ProcessRecipe processRecipe, SideCarOptions options,
            List<ImageData> imageList = null)
        {
            if (project == null)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            await Task.Run(() =>
            {
                ProcessFromSideCars(project, processRecipe, options, imageList);
            });
        }

        /// <summary>
        /// Write a sidecar file next to each source image
        /// </summary>
        private void CreateSideCars(ProjectData project, ProcessRecipe processRecipe, List<ImageData> imageList = null)
        {
            if (project == null)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            if (processRecipe == null)
            {
                Logger.LogDebug("No process recipe");
                return;
            }

            IList<ImageData> workingImageList = imageList;
            if (imageList == null)
            {
                // Unlike ProcessProject, an empty list is not rejected here; the loop simply runs
                // zero times.
                workingImageList = project.GetImages(true);
            }

            ProcessingProjectInProgress = true;
            ProcessProjectEvent?.Invoke(true);

            bool cancel = false;
            int statusId = -1;
            ICancelableProgressBar progress = CreateProgressBarDelegate("Sidecars", () =>
            {
                cancel = true;
                statusId = StatusBar.Status(Strings.Lookup("Generic", "Cancelling in progress"));
            });
            progress.SetMax(workingImageList.Count);
            progress.SetTextAndProgress("", 0);

            // not done in parallel to ensure we can build IIQ, which writes temp files
            foreach (ImageData imageData in workingImageList)
            {
                if (cancel)
                {
                    if (statusId == -1)
                    {
                        break;
                    }

                    StatusBar.Completed(statusId, null);
                    statusId = -1;
                    break;
                }

                progress.UpdateProgress(0, imageData.Name ?? "");

                string fileName = imageData.AbsoluteRawPath;

                string folder = Path.GetDirectoryName(fileName);
                Logger.LogDebug("folder: " + folder);


                string name = Path.GetFileNameWithoutExtension(fileName);
                string sidecarExt = "json";
                string outputFilename = Path.Join(folder, name + "." + sidecarExt);

                ProcessSpec spec = new ProcessSpec() { Type = "SingleFile", ConvertConfigSerialized = processRecipe.ConvertConfigSerialized };
                string sidecar = spec.Serialize();

                try
                {
                    // A write failure is only logged. The loop goes on and the progress bar still
                    // advances for that image.
                    File.WriteAllText(outputFilename, sidecar);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"Unable to write sidecar {outputFilename}. Exception: {ex.Message}");
                }

                Logger.LogDebug($"{fileName} -> {outputFilename}");
                progress.UpdateProgress(1, imageData.Name ?? "");
            }

            progress.Close();

            ProcessingProjectInProgress = false;
            ProcessProjectEvent?.Invoke(false);
        }

        /// <summary>
        /// Unlike the other runs, an empty imageList falls back to all project images, just as a
        /// null one does. The processor receives a DeepCopy of the recipe and a back-reference to
        /// this manager. Cancelling from the progress bar is forwarded to the processor.
        /// </summary>
        private void ProcessFromSideCars(ProjectData project, ProcessRecipe processRecipe, SideCarOptions options,
            List<ImageData> imageList = null)
        {
            if (project == null)
            {
                Logger.LogDebug("No images in project");
                return;
            }

            if (processRecipe == null)
            {
                Logger.LogDebug("No process recipe");
                return;
            }

            IList<ImageData> workingImageList = imageList;
            if (imageList == null || imageList.Count == 0)
            {
                workingImageList = project.GetImages(true);
            }

            var copyOfProcessRecipe = processRecipe.DeepCopy();
            ProcessingProjectInProgress = true;
            ProcessProjectEvent?.Invoke(true);

            SideCarProcessing processor = new SideCarProcessing(this);
            ICancelableProgressBar progress = CreateProgressBarDelegate("Processing Sidecars", () => { processor.Cancel(); });

            // Run is synchronous. The project flag stays true, and the progress bar stays open,
            // until it returns.
            processor.Run(project, copyOfProcessRecipe, options, workingImageList, progress);

            progress.Close();

            ProcessingProjectInProgress = false;
            ProcessProjectEvent?.Invoke(false);
        }

        /// <summary>
        /// Returns true only when it created the folder. It returns false when the folder exists or
        /// is null, since Directory.Exists gives false for null and creation is then skipped.
        /// Directory.CreateDirectory also creates any missing parent folders.
        /// </summary>
        private bool CreateDirectoryIfItDoesNotExist(string folder)
        {
            if (!Directory.Exists(folder))
            {
                if (folder != null)
                {
                    Directory.CreateDirectory(folder);
                    return true;
                }
            }
            return false;
        }
    }
}
