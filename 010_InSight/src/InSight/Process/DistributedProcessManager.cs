/*
 * Converts project images into output files by starting a separate ImageProcessNode.exe process
 * per image, with several running at once. ProcessAsync builds one parameter set per image through
 * CreateJob, checks that the output folder can be written, applies the recipe's overwrite mode
 * (prompting in Ask mode), and passes the remaining jobs to RunProcessJobs. RunProcessJobs sizes a
 * semaphore from free GPU memory read through DXGI, capped by MaxNoOfParallelJobs. It then runs
 * RunProcessJob for each job on the thread pool, writes success or failure back onto the image
 * record and raises the start and end events. The shared Cancel flag stops queueing, and
 * _processTimeList collects per-image times for the summary logged at the end.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ImageProcessNode;
using InSight.Calibrations;
using InSight.Definitions;
using InSight.Project;
using InSight.TokenPathBuildingService;
using InSight.UiStatusBar;
using InSight.Utilities;
using P1.ImageSdk;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;

namespace InSight.Process;

#pragma warning disable CS8618

internal class DistributedProcessManager
{
    /// <summary>
    /// Supplies geometric calibrations keyed by camera serial number; CreateJob reads it only when
    /// the recipe uses external calibration.
    /// </summary>
    private readonly GeometricCalibrationManager _geometricCalibrationManager;
    public event Action<ImageData> ProcessStartedEvent;
    public event Action<ImageData> ProcessEndedEvent;
    /// <summary>
    /// Upper bound on concurrent node processes; RunProcessJobs uses the smaller of this and its
    /// memory-based estimate.
    /// </summary>
    public int MaxNoOfParallelJobs { get; set; } = 4;
    /// <summary>
    /// When true, each line a node writes to standard output is logged with an I&lt;job number&gt;
    /// prefix.
    /// </summary>
    public bool EnableImageSdkLogging { get; set; } = true;
    /// <summary>
    /// ProcessAsync resets this at the start and sets it when a folder is unwritable or the user
    /// declines. RunProcessJobs checks it before starting each job, and jobs already started keep
    /// running.
    /// </summary>
    public bool Cancel { get; set; }

    /// <summary>
    /// Elapsed milliseconds of each finished node run, appended from worker tasks under a lock and
    /// averaged for the run summary.
    /// </summary>
    private readonly List<long> _processTimeList = new();
    /// <summary>
    /// One instance serves every image in a run. ProcessAsync sets its NeedToAskUser back to true
    /// at the start of each run and reads OverwriteFile after each prompt.
    /// </summary>
    private UiProcess.OverwriteAskViewModel _overwriteAskViewModel = new();

    public DistributedProcessManager(GeometricCalibrationManager geometricCalibrationManager)
    {
        _geometricCalibrationManager = geometricCalibrationManager;
        // Only logs the adapters and their memory at construction; nothing from it is kept.
        GetGpuInfo();
    }

    public async Task ProcessAsync(ProjectData project, ProcessRecipe processRecipe, List<ImageData> imageList, ICancelableProgressBar progress)
    {
        // A null project returns before any run state is reset, so Cancel and the time list keep
        // their previous values.
        if (project == null)
        {
            Logger.LogDebug("No images in project");
            return;
        }

        // A null imageList means every image in the project. An empty list yields no jobs, so
        // nothing is run or summarised.
        IList<ImageData> imagesToProcess = imageList ?? project.GetImages(); // If not specified then do all images in current project
        var timer = Stopwatch.StartNew();
        // Cleared so the summary average covers only this run.
        _processTimeList.Clear();
        Cancel = false;
        _overwriteAskViewModel.NeedToAskUser = true;
        var jobs = new List<RemoteJob>();
        // The folder, writability and overwrite checks run for every image before any node starts.
        // A break with Cancel set also stops RunProcessJobs before its first job, so jobs already
        // collected are not run.
        foreach (var imageData in imagesToProcess)
        {
            var job = CreateJob(processRecipe, imageData);
            // Null means CreateJob already recorded the failure on the image or logged an
            // exception; the image is then skipped.
            if (job != null)
            {
                var processImage = true;
                var destinationDir = Path.GetDirectoryName(job.OutputFile);
                bool canWriteToDestinationPath = true;
                string canWriteToDestinationPathMessage = string.Empty;
                try
                {
                    // Creation errors are caught so they lead to the same user message and stop as
                    // an unwritable folder.
                    CreateDirectoryIfItDoesNotExist(destinationDir);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"Unable to create output folder {destinationDir}. Exception: {ex.Message}");
                    canWriteToDestinationPath = false;
                    canWriteToDestinationPathMessage = "Unable to create folder";
                }
 
                // The writability probe runs only if creation succeeded, so the creation failure
                // message is not replaced.
                if (canWriteToDestinationPath)
                    canWriteToDestinationPath &= FileUtility.IsFolderWritable(destinationDir, out canWriteToDestinationPathMessage);

                // Any unwritable destination stops the whole batch after telling the user. Each
                // message line, including the reason text, goes through the localization lookup.
                if (!canWriteToDestinationPath)
                {
                    var sb = new StringBuilder();
                    sb.AppendLine(P1Infrastructure.Localization.Strings.Lookup("Generic", "Destination folder cannot be written to"));
                    sb.AppendLine(P1Infrastructure.Localization.Strings.Lookup("Generic",canWriteToDestinationPathMessage));
                    sb.AppendLine();
                    sb.AppendLine(destinationDir);
                    sb.AppendLine();
                    sb.AppendLine(P1Infrastructure.Localization.Strings.Lookup("Generic", "Processing will be stopped"));
                    await PopupMessage.Show(MessageNumber.NoMessageNumber, "Processing" ,sb.ToString());
                    Cancel = true;
                    break;
                }

                // Existing output is handled by OverwriteMode. When there is no existing file,
                // job.Overwrite stays false as CreateJob set it.
                if (File.Exists(job.OutputFile))
                {
                    // Only Ask asks the user; other modes decide with no prompt.
                    if (processRecipe.OverwriteMode == ProcessRecipe.OverwriteModeType.Ask) 
                    {
                        // A false answer cancels the whole batch; a true one is refined by
                        // OverwriteFile into overwrite or skip.
                        bool shallWeProceed = await _overwriteAskViewModel.ShallWeProceed(job.OutputFile);
                        if (shallWeProceed)
                        {
                            if (_overwriteAskViewModel.OverwriteFile)
                            {
                                job.Overwrite = true;
                                processImage = true;
                            }
                            else
                            {
                                // make sure that the link to the latest processed file is there
                                // This can be lost if the project is closed/recoded before the processing complete
                                processImage = false;
                                imageData.LastProcessFilePath = job.OutputFile;
                            }
                        }
                        else
                        {
                            Cancel = true;
                            break;
                        }
                    }
                    else
                    {
                        // Modes other than Overwrite still queue the job, with Overwrite false.
                        if (processRecipe.OverwriteMode == ProcessRecipe.OverwriteModeType.Overwrite)
                        {
                            job.Overwrite = true;
                        }
                        else
                        {
                            job.Overwrite = false;
                        }
                    }
                }

                if (processImage)
                    jobs.Add(new RemoteJob(imageData, job));
                else
                {
                    // Skipped images are marked processed with a note, not failed.
                    imageData.IsProcessed = true;
                    imageData.ErrorMessage = "Already processed";
                    var log = $"Skip file {job.OutputFile} (already processed)";
                    Logger.LogDebug(log);
                    StatusBar.Status(log, 10);
                }
            }
        }

        if (jobs.Count > 0)
        {
            await RunProcessJobs(processRecipe, jobs, progress);
        }
        timer.Stop();

        // Guards Average, which throws on an empty list. For example, 8 jobs and 20 s total give
        // time/image 2.500s, while avg is the mean node time and can be larger when nodes overlap.
        if (_processTimeList.Count > 0)
        {
            var avg = _processTimeList.Average() / 1000.0;
            var totalTime = timer.ElapsedMilliseconds / 1000.0;
            var timePerImage = totalTime / jobs.Count;
            var log = $"Running {jobs.Count} average={avg:F3}s, time/image={timePerImage:F3}s, Total={totalTime:F3}s";
            Logger.LogDebug(log);
            StatusBar.Status(log, 10);
        }
    }

#pragma warning disable CA1031
    /// <summary>
    /// Builds the node parameters for one image, or returns null after recording the reason on the
    /// image. Any exception is only logged and also yields null.
    /// </summary>
    private ProcessNodeParameters CreateJob(ProcessRecipe processRecipe, ImageData imageData)
    {
        try
        {
            // the convert config serialized contains the referenced associations
            // since geometric calibration is always overwritten these need to be replaced before passing it on to the SDK
            if (processRecipe.UseExternalCalibration)
            {
                // The recipe's stored config is deserialized, edited and serialized back into
                // processRecipe itself, so each later image starts from the config written for the
                // previous one.
                var slaveConvertConfig = ConvertConfig.Deserialize(processRecipe.ConvertConfigSerialized);

                if (_geometricCalibrationManager.CalibrationList.TryGetValue(imageData.CameraSerialNo, out var geometricCalibration))
                {
                    // Turns compensation off and correction on before assigning this camera's
                    // calibration.
                    slaveConvertConfig.GeometricCorrectionCompensationEnabled = false;
                    slaveConvertConfig.SetGeometricCorrectionEnabled(true);
                    slaveConvertConfig.GeometricCorrection = geometricCalibration;
                    processRecipe.ConvertConfigSerialized = slaveConvertConfig.Serialize();
                }
                else
                {
                    // Without a calibration for this serial number, the image fails here and never
                    // reaches a node.
                    var msg = "Failed processing image, no matching calibration found";
                    Logger.LogError(msg + " image: " + imageData.Name);
                    imageData.ErrorMessage  = msg;
                    imageData.FailedProcessing = true;
                    StatusBar.Status("Error: " + Path.GetFileName(imageData.AbsoluteRawPath) + " " + msg);
                    return null;
                }
            }

            // Setup of the full file name for the processed file
            var inputFile = imageData.AbsoluteRawPath;
            var folder = Path.GetDirectoryName(inputFile);
            Logger.LogDebug("folder: " + folder);

            var parentFolder = "";
            // With source placement, input D:\in\img1.raw and JPEG output give parentFolder
            // D:\in\JPG. Otherwise the recipe's destination root is used.
            if (processRecipe.PlaceOutputFilesWithSourceFiles)
            {
                if (processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
                {
                    parentFolder = $"{folder}{Path.DirectorySeparatorChar}JPG";
                }
                else
                {
                    parentFolder = $"{folder}{Path.DirectorySeparatorChar}TIFF";
                }
            }
            else
            {
                parentFolder = processRecipe.DestinationRootDirectory;
            }

            // The folder and the base name both come from the recipe's naming services, each given
            // a new parameter object built from the image.
            var subfolder = processRecipe.FolderNameService.GetResolvedString(new FileNameParamsImpl(imageData));
            var originalFileName = processRecipe.FileNameService.GetResolvedString(new FileNameParamsImpl(imageData));

            var extension = processRecipe.FileTypeToExtension();
            // For example, parent D:\in\JPG, subfolder Flight1, name img1 and extension jpg give
            // D:\in\JPG\Flight1\img1.jpg.
            var outputFile = Path.Join(parentFolder, subfolder, originalFileName + '.' + extension);

            Logger.LogDebug($"Processing {Path.GetFileName(inputFile)} -> {Path.GetFileName(outputFile)}...");
            // Read after the calibration swap above, so the node receives the edited config.
            var convertConfigSerialized = processRecipe.ConvertConfigSerialized;

            // Overwrite starts false and ProcessAsync may change it. Enums become plain node
            // values: TIF or JPG, JpegIncludeDistortionParameters 1 for one JpegDistortionType
            // value and 0 otherwise, and TiffOutputFormat 1 only for Rgb48.
            var parameters = new ProcessNodeParameters
            {
                InputFile = inputFile,
                OutputFile = outputFile,
                ConvertConfigSerialized = convertConfigSerialized,
                Overwrite = false,
                FileType = (processRecipe.OutputFileType == ProcessRecipe.FileType.Tiff ? "TIF" : "JPG"),
                JpegOverwriteFocalLength = processRecipe.JpegOverwriteFocalLength,
                JpegIncludeDistortionParameters = (processRecipe.JpegIncludeDistortionParameters == ProcessRecipe.JpegDistortionType.Pix4d) ? 1 : 0,
                JpegIncludeMetricCalibration = processRecipe.JpegIncludeMetricCalibration,
                JpegQuality = processRecipe.JpegQuality,
                TiffOutputFormat = (processRecipe.OutputFormat == ProcessRecipe.OutputFormatType.Rgb48 ? 1 : 0)
            };

            {// Safety check if input file exists before sending to process node
                // A missing input is marked failed on the image here, so no node is started for
                // it.
                if (!File.Exists(inputFile))
                {
                    imageData.ErrorMessage = "Cannot find file";
                    imageData.FailedProcessing = true;
                    Logger.LogDebug("Cannot find inputfile " + inputFile);
                    return null;
                }
            }
            return parameters;
        }
        catch (Exception ex)
        {
            Logger.LogWarning("Unable to create parameters for ProcessNode. Exception: " + ex.Message);
            return null;
        }
    }
#pragma warning restore CA1031

    /// <summary>
    /// Runs the jobs with at most maxNoOfProcesses node processes at once and finishes when every
    /// started job has ended. The inner task it returns is already completed.
    /// </summary>
    private async Task<Task> RunProcessJobs(ProcessRecipe processRecipe, List<RemoteJob> jobs, ICancelableProgressBar progress)
    {
        /* The luminance from a 24 bit 20 megapixel sensor is 60MB. so the total required memory will be around 3x regardless if it is RGB or Mono12 */
        double ramAvailableMegaBytes = GetAvailableNvidiaGpuRamMB();
        // Zero means no matching adapter was found or DXGI failed. In that case the other probe's
        // out value is used directly as the megabyte figure.
        if (ramAvailableMegaBytes == 0)
        {
            GpuProbe.GetAvailableMemory(out var gig);
            ramAvailableMegaBytes = gig;
        }

        // One node per full 5000 MB. For example, 11800 MB gives 2, while 4200 MB gives 0 and is
        // raised to 1 below. The result is then capped by MaxNoOfParallelJobs, which is 4 by
        // default.
        var maxNoOfProcesses = (int)Math.Truncate( ramAvailableMegaBytes / 5000.0);
        if (maxNoOfProcesses < 1)
        {
            Logger.LogDebug($"Not enough available RAM to use multiple processes {ramAvailableMegaBytes:F2} - required {5000.0:F2}");
            maxNoOfProcesses = 1;
        }
        maxNoOfProcesses = Math.Min(maxNoOfProcesses, MaxNoOfParallelJobs);

        string info = $"Processing using {maxNoOfProcesses} Processing nodes";
        StatusBar.Status(info);
        Logger.LogInformation(info);

        // Each job takes a slot before it starts and its worker releases it at the end, so the
        // loop waits while the limit is reached.
        var semaphore = new SemaphoreSlim(maxNoOfProcesses);
        var runningJobs = new List<Task>();
        int jobNo = 1;
        foreach (var job in jobs)
        {
            await semaphore.WaitAsync();
            // Checked after a slot is taken, so a cancel stops queueing at the next job while
            // workers already started run on.
            if (Cancel)
            {
                break;
            }

            // Each worker updates its image record, adds its time and reports progress before
            // freeing its slot.
            var cmd = Task.Run(async () =>
            {
                ProcessStartedEvent?.Invoke(job.ImageData);

                // RunProcessJob blocks this pool thread until the node exits; the task it returns
                // is already completed.
                var success = await RunProcessJob(jobNo++, job.Parameters, out var processTime, out var errorMessage);
                if (success)
                {
                    job.ImageData.LastProcessRecipe = processRecipe.Name;
                    job.ImageData.LastProcessFilePath = job.Parameters.OutputFile;
                    job.ImageData.LastProcessDateTime = DateTime.Now;
                    job.ImageData.ErrorMessage = "";
                    job.ImageData.IsProcessed = true;
                    job.ImageData.FailedProcessing = false;
                }
                else
                {
                    // On failure, the previous LastProcess values on the image are left as they
                    // were.
                    job.ImageData.ErrorMessage = errorMessage;
                    job.ImageData.IsProcessed = false;
                    job.ImageData.FailedProcessing = true;
                    StatusBar.Status("Error processing: " + Path.GetFileName(job.ImageData.AbsoluteRawPath) + " " + errorMessage);
                }

                ProcessEndedEvent?.Invoke(job.ImageData);
                // Workers finish concurrently, so the shared list is guarded.
                lock (_processTimeList)
                {
                    _processTimeList.Add(processTime);
                }
                // Advances the bar by one for each finished job, whether it failed or not.
                progress?.UpdateProgress(1, Path.GetFileName(job.Parameters.InputFile) ?? "");
                // Released last, so the next job starts only after this image's state and progress
                // are updated.
                semaphore.Release();
            });
            runningJobs.Add(cmd);
        }

        // Waits only for the jobs started before any cancel.
        await Task.WhenAll(runningJobs);
        return Task.CompletedTask;
    }

    /// <summary>
    /// Starts one node with the serialized parameters as its single argument, waits for it to exit
    /// and maps the exit code to a message. Success means exit code 0. A start exception leaves
    /// success false and the message empty.
    /// </summary>
    private Task<bool> RunProcessJob(int no, ProcessNodeParameters job, out long processTimeMs, out string errorMessage)
    {
        var id = StatusBar.Start("Processing " + Path.GetFileName(job.InputFile));
        var stopwatch = Stopwatch.StartNew();
        var success = false;
        errorMessage = string.Empty;
        try
        {
            var serialized = job.Serialize();

            var startInfo = new System.Diagnostics.Process
            {
                StartInfo =
                {
                    FileName = "ImageProcessNode.exe",
                    UseShellExecute = false,
                    RedirectStandardInput = true,
                    RedirectStandardOutput = true,
                    CreateNoWindow = true
                }
            };
            // ArgumentList quotes the serialized text as one argument, so spaces or quotes inside
            // it do not split it.
            startInfo.StartInfo.ArgumentList.Add(serialized);
            startInfo.Start();

            var outputReader = startInfo.StandardOutput;
            var inputWriter = startInfo.StandardInput;

            // Standard output is drained on a background task so the node is not held up by a full
            // pipe while this thread waits for it to exit.
            _ = Task.Run(async () =>
            {
                string line;
                while ((line = await outputReader.ReadLineAsync()) != null)
                {
                    if (EnableImageSdkLogging)
                    {
                        Logger.LogDebug($"I{no}: {line}");
                    }
                }
            });

            // Blocks the calling thread until the node exits.
            startInfo.WaitForExit();
            var exitCode = startInfo.ExitCode;
            if (exitCode == 0)
                success = true;
            else
                success = false;
            // Codes 1 to 9 have fixed messages. Any other non-zero code, for example 12, becomes
            // "Error 12 in the processing node".
            switch (exitCode)
            {
                case 0:
                    errorMessage = "";
                    break;
                case 1:
                    errorMessage = "Invalid parameters";
                    break;
                case 2:
                    errorMessage = "No input file";
                    break;
                case 3:
                    errorMessage = "No output file";
                    break;
                case 4:
                    errorMessage = "No ConvertConfig";
                    break;
                case 5:
                    errorMessage = "No FileType";
                    break;
                case 6:
                    errorMessage = "Invalid Filetype";
                    break;
                case 7:
                    errorMessage = "Cannot find input file";
                    break;
                case 8:
                    errorMessage = "Output file exists";
                    break;
                case 9:
                    errorMessage = "Exception in ImageSDK ";
                    break;
                default:
                    errorMessage = $"Error {exitCode} in the processing node";
                    break;
            }
            // Logged as a warning for every exit, including code 0.
            Logger.LogWarning($"ProcessNode exited with code {exitCode}");
        }
        catch (Exception ex)
        {
            Logger.LogWarning("Processing failed. Exception: " + ex.Message);
        }

        stopwatch.Stop();
        // The time includes process start-up and is recorded for failed runs too.
        processTimeMs = stopwatch.ElapsedMilliseconds;

        Logger.LogDebug($"Processing took {processTimeMs}ms");
        StatusBar.Completed(id, null);
        return Task.FromResult(success);
    }

    /// <summary>
    /// Returns true only when it creates the folder. An existing folder, or a null one such as
    /// GetDirectoryName returns for a root path, gives false.
    /// </summary>
    private bool CreateDirectoryIfItDoesNotExist(string? folder)
    {
        if (!Directory.Exists(folder) && folder != null)
        {
            Directory.CreateDirectory(folder);
            return true;
        }
        else
        {
            return false;
        }
    }

    /// <summary>
    ///  Uses DXGI to find all discrete NVIDIA GPUs and determines the largest
    ///  currently available VRAM (in MB) of a single GPU. This does NOT include iGPUs, WDDM cache,
    ///  or shared virtual memory—only actual dedicated VRAM.
    ///  
    ///  Dependencies: SharpDX.DXGI (NuGet: SharpDX.DXGI)
    /// </summary>
    /// <returns>
    ///  Largest available VRAM of any NVIDIA GPU in megabytes.
    ///  If none found, returns 0.
    /// </returns>
    public long GetAvailableNvidiaGpuRamMB()
    {
        // Keeps the best figure of any single adapter, not a sum across adapters.
        long bestAvailableGpuRamMB = 0;

        // An adapter is counted only if its LUID, its device id and its trimmed description are
        // all new.
        var seenLuids       = new HashSet<long>();
        var seenDeviceIds   = new HashSet<long>();
        var seenGpuNames    = new HashSet<string>();

        bool TryAccumulateAdapter(SharpDX.DXGI.Adapter1 adapter)
        {
            var desc = adapter.Description1;
            // Software adapters are skipped.
            if ((desc.Flags & SharpDX.DXGI.AdapterFlags.Software) == SharpDX.DXGI.AdapterFlags.Software)
                return false;
            if (desc.VendorId != 0x10DE)
                return false; // not NVIDIA
            var luidKey = desc.Luid;
            if (!seenLuids.Add(luidKey))
                return false; // same LUID (e.g., mirrored adapter)
            var devIdKey = desc.DeviceId;
            if (!seenDeviceIds.Add(devIdKey))
                return false; // same DeviceId
            var name = desc.Description?.Trim() ?? "Unknown NVIDIA GPU";
            if (!seenGpuNames.Add(name))
                return false; // add the same GPU with different Device or Luid ¯\_(ツ)_/¯
            
            // Shifting right by 20 divides bytes by 1,048,576; for example, 8,589,934,592 bytes
            // give 8192 MB. This total is only logged.
            long totalLocalVramMB = (long)desc.DedicatedVideoMemory >> 20;
            long budgetMB = 0, usageMB = 0, availableMB = 0;

            SharpDX.DXGI.Adapter3 adapter3 = null;
            try
            {
                // Many drivers expose Adapter3 for Local(Video) segment info
                adapter3 = adapter.QueryInterfaceOrNull<SharpDX.DXGI.Adapter3>();
            }
            catch { /* driver might not support Adapter3 */ }

            // Without Adapter3 the available figure stays 0, so the adapter is logged but cannot
            // raise the best value.
            if (adapter3 != null)
            {
                var info = adapter3.QueryVideoMemoryInfo(0, SharpDX.DXGI.MemorySegmentGroup.Local);
                budgetMB = info.Budget >> 20;
                usageMB  = info.CurrentUsage >> 20;
                // Available is budget minus current usage, floored at 0. For example, a 7000 MB
                // budget with 1500 MB in use gives 5500 MB.
                availableMB  = Math.Max(0, (info.Budget - info.CurrentUsage) >> 20);
            }
          
            bestAvailableGpuRamMB = Math.Max(availableMB, bestAvailableGpuRamMB);
            Logger.LogInformation($"NVIDIA GPU \"{name}\": TotalLocal={totalLocalVramMB}MB, " +
                                  $"Budget={budgetMB}MB, Usage={usageMB}MB, Available≈{availableMB}MB");
            adapter3?.Dispose();
            return true;
        }

        try
        {
            using (var factory = new SharpDX.DXGI.Factory4())
            {
                // Each adapter is disposed after it is inspected, and the factory is disposed
                // after the loop.
                for (var i = 0; i < factory.GetAdapterCount1(); i++)
                {
                    using var adapter = factory.GetAdapter1(i);
                    TryAccumulateAdapter(adapter);
                }
            }


        }
        catch (Exception ex)
        {
            // If DXGI isn't available (very old driver) or any enumeration error occurs,
            // we’ll return 0 so callers can fall back to another memory probe.
            Logger.LogWarning("An error occurred obtaining NVIDIA GPU RAM: " + ex.Message);
        }

        return bestAvailableGpuRamMB;
    }

    /// <summary>
    /// Sums the driver budget, not budget minus usage, over adapters whose lowercased description
    /// passes the name test, skipping repeated device ids. On an error it logs and returns the sum
    /// reached so far.
    /// </summary>
    public long GetAvailableGpuRam()
    {
        long totalAvailableMb = 0;
        try
        {
            var factory = new SharpDX.DXGI.Factory1();
            var uniqueAdapters = new List<int>();

            for (var adapterIndex = 0; adapterIndex < factory.GetAdapterCount(); adapterIndex++)
            {
                var adapter = factory.GetAdapter(adapterIndex);
                var desc = adapter.Description;

                if (uniqueAdapters.Contains(desc.DeviceId))
                {
                    continue;
                }

                uniqueAdapters.Add(desc.DeviceId);

                var name = desc.Description.Trim();
                if (desc.Description.ToLower().Contains("nvidia"))
                {
                    // Dividing by 1024*1024 turns bytes into MB; this total is logged next to the
                    // budget.
                    var totalMemoryMb = (long)(desc.DedicatedVideoMemory / (1024 * 1024));
                    var queryInterface = adapter.QueryInterface<SharpDX.DXGI.Adapter3>();
                    var memoryInfo = queryInterface.QueryVideoMemoryInfo(0, SharpDX.DXGI.MemorySegmentGroup.Local);
                    var availableAssumedByDriver = memoryInfo.CurrentUsage / (1024 * 1024);
                    var availableMb = memoryInfo.Budget / (1024 * 1024);
                    totalAvailableMb += availableMb;
                    Logger.LogInformation($"GPU {name} {availableMb}/{totalMemoryMb}MB");
                }
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning("An error occurred obtaining GPU RAM: " + ex.Message);
        }

        return totalAvailableMb;
    }

    /// <summary>
    /// Logs the name, dedicated memory, usage and budget of each adapter with a new device id, with
    /// no vendor filter. Any error ends the loop with a debug log.
    /// </summary>
    public void GetGpuInfo()

    {
        try
        {
            var factory = new SharpDX.DXGI.Factory4();
            var uniqueAdapters = new List<int>();

            for (var adapterIndex = 0; adapterIndex < factory.GetAdapterCount(); adapterIndex++)
            {
                var adapter = factory.GetAdapter(adapterIndex);
                var desc = adapter.Description;

                if (uniqueAdapters.Contains(desc.DeviceId))
                {
                    continue;
                }

                uniqueAdapters.Add(desc.DeviceId);
                Logger.LogDebug("GPU: " + desc.Description.Trim());
                var totalMemoryMb = (long)(desc.DedicatedVideoMemory / (1024 * 1024));
                Logger.LogDebug($"Total GPU RAM: {totalMemoryMb} MB");
                var isNvidia = desc.Description.ToLower().Contains("nvidia");
                Logger.LogDebug($"Is Nvidia: {isNvidia}");

                // Adapter3 is required here; an adapter without it throws and stops the logging of
                // the remaining adapters.
                var queryInterface = adapter.QueryInterface<SharpDX.DXGI.Adapter3>();
                var memoryInfo = queryInterface.QueryVideoMemoryInfo(0, SharpDX.DXGI.MemorySegmentGroup.Local);
                var usageMb = memoryInfo.CurrentUsage / (1024 * 1024);
                Logger.LogDebug($"Current GPU Memory Usage: {usageMb} MB");
                
                var availableMb = memoryInfo.Budget / (1024 * 1024);
                Logger.LogDebug($"Available GPU Memory: {availableMb} MB");
            }
        }
        catch (Exception ex)
        {
            Logger.LogDebug("An error occurred: " + ex.Message);
        }
    }
}
