/*
 * Processes a batch of raw images using the JSON sidecar that sits next to each one. Run stores
 * the inputs in fields shared by every later step. Analyze then reads each sidecar, groups images
 * whose sidecars name each other's files into clusters, and stops the run with a message box if
 * anything is wrong. Process then either converts each image alone through the ProcessManager with
 * its sidecar's convert config, or converts each cluster's RGB0 and RGB1 images and stitches them.
 * When stacking, it also stacks the NIR image onto the stitched result, and the output is written
 * as JPEG or TIFF into a Stitched subfolder. A fine calibration from each successful stitch is
 * kept and fed into the next one.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using InSight.Definitions;
using InSight.Process.SideCar;
using InSight.Project;
using InSight.UiStatusBar;
using P1.ImageSdk;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using ConvertConfig = P1.ImageSdk.ConvertConfig;

namespace InSight.Process
{
  internal class SideCarProcessing
  {
    /// <summary>
    /// -1 means no cancel status is shown; Cancel sets one and Process completes it once the work
    /// has ended.
    /// </summary>
    private int _statusId = -1;

    private ProcessManager _processManager;
    private ProjectData _project;
    private ProcessRecipe _processRecipe;
    private SideCarOptions _options;
    private IList<ImageData> _imageList;
    private ICancelableProgressBar _progress;
    /// <summary>
    /// Set by Cancel and read only between images or clusters, so an item already in progress still
    /// runs to its end.
    /// </summary>
    private bool _cancel;

    private List<string> _errorMessages = new List<string>();
    /// <summary>
    /// Keyed by ImageCluster.Id, the sum of the lower-cased file-name hashes of its files. String
    /// hash codes differ from one process run to the next, so these keys only mean something within
    /// one run.
    /// </summary>
    private Dictionary<int, ImageCluster> _clusters = new Dictionary<int, ImageCluster>();

    /// <summary>
    /// Fine calibration handed to the next Stitching instance. StitchImages replaces it on an OK
    /// result, clears it when no matching pairs are found and keeps it on any other failure.
    /// </summary>
    public byte[] mLatestStitchingFineCalibration;
    public byte[] mLatestStackingFineCalibration;

    public SideCarProcessing(ProcessManager processManager) => _processManager = processManager;

    public void Cancel()
    {
      _cancel = true;
      _statusId = StatusBar.Status(Lookup("Cancelling in progress"), 10);
    }

    /// <summary>
    /// Analyze and Process read everything from the fields set here, so Run must come first;
    /// Process starts only when Analyze reports no errors.
    /// </summary>
    public void Run(ProjectData project, ProcessRecipe processRecipe, SideCarOptions options, IList<ImageData> imageList, ICancelableProgressBar progress)
    {
      this._project = project;
      this._processRecipe = processRecipe;
      _options = options;
      this._imageList = imageList;
      this._progress = progress;

      if (!Analyze())
        return;

      this.Process();
    }

    /// <summary>
    /// Works in three passes: read each image's sidecar, merge the images into clusters, then drop
    /// clusters that cannot be processed with the chosen options. Returns false, after showing the
    /// collected errors, if an image had no usable sidecar, a type was unsupported or a cluster was
    /// dropped.
    /// </summary>
    public bool Analyze()
    {
      _progress.UpdateProgress(0, "Analyzing");

      var analyzeStatusId = StatusBar.Start(Lookup("Analyzing SideCars"));

      var explodedImagePathAndProcessSpec = new Dictionary<string, ProcessSpec>();

      foreach (var imageData in _imageList)
      {
        ProcessSpec processSpec;
        if (GetSideCar(imageData, out processSpec))
        {
          // Keyed by absolute path; Dictionary.Add throws if the same path appears twice in the
          // image list.
          explodedImagePathAndProcessSpec.Add(imageData.AbsoluteRawPath, processSpec);
        }
        else
        {
          var errMessage = Lookup("No valid sidecar found for");
          _errorMessages.Add($"{errMessage} {Path.GetFileName(imageData.AbsoluteRawPath)}");
        }
      }

      foreach (var imagePathAndProcessSpec in explodedImagePathAndProcessSpec)
      {
        var processSpec = imagePathAndProcessSpec.Value;
        var imagePath = imagePathAndProcessSpec.Key;

        // An unsupported type is reported but the image is still clustered; the error alone makes
        // Analyze return false.
        switch (processSpec.Type)
        {
          case ProcessSpec.TypeSingleFile:
          case ProcessSpec.TypeStitchTwo:
          case ProcessSpec.TypeStackTwo:
          case ProcessSpec.TypeStackThree:
            // we support these
            break;

          default:
            {
              var errUnsupportedType = Lookup("Unsupported Sidecar type for");
              _errorMessages.Add($"{errUnsupportedType} {Path.GetFileName(imagePath)} ({processSpec.Type})");
            }
            break;
        }

        var imageFileName = Path.GetFileName(imagePath);

        // A fresh cluster is used unless an existing cluster of the same type already holds one of
        // this sidecar's three file names. Example: if A.json names A and B and a cluster already
        // holds B, the entries from A.json join that cluster.
        var imageCluster = new ImageCluster() { Type = processSpec.Type };
        foreach (var existingCluster in _clusters.Values)
        {
          if (existingCluster.Type != processSpec.Type)
            continue;

          if (existingCluster.HasFile(Path.GetFileName(processSpec.RGB0FileName)))
          {
            imageCluster = existingCluster;
            break;
          }

          if (existingCluster.HasFile(Path.GetFileName(processSpec.RGB1FileName)))
          {
            imageCluster = existingCluster;
            break;
          }

          if (existingCluster.HasFile(Path.GetFileName(processSpec.Nir0FileName)))
          {
            imageCluster = existingCluster;
            break;
          }
        }

        // we will always be adding, and if there are no file names specified, nothing will be done
        imageCluster.AddFile(new IIQFile(Position.RGB0, processSpec.RGB0FileName));
        // AddFile ignores empty names, and a position that is already filled keeps its file with a
        // warning logged, so re-adding a matched cluster's files leaves them unchanged.
        imageCluster.AddFile(new IIQFile(Position.RGB1, processSpec.RGB1FileName));
        imageCluster.AddFile(new IIQFile(Position.NIR0, processSpec.Nir0FileName));

        // The id is recomputed from the file names. A cluster already registered under the same id
        // and type is reused, while a type clash only logs a warning and keeps working with the
        // new, unregistered cluster.
        var hashCode = imageCluster.Id;
        if (_clusters.ContainsKey(hashCode))
        {
          if (_clusters[hashCode].Type == processSpec.Type)
            imageCluster = _clusters[hashCode];
          else
          {
            Logger.LogWarning($"{Path.GetFileName(imagePath)} is found in more sidecars, but with different types");
          }
        }
        else
        {
          _clusters.Add(hashCode, imageCluster);
        }

        // now add the current (from the project list) file to the corresponding cluster, asssociated with 0, 1 or 2
        Position position;
        // Finds which position this project image holds by comparing the hash of its lower-cased
        // name; an image whose own name is not in its sidecar is skipped.
        var iiqFile = imageCluster.GetFile(imageFileName, out position);
        if (iiqFile == null)
        {
          Logger.LogWarning($"File is not in cluster - which it should be {imageFileName}");
          continue;
        }

        // Replaces the path taken from the sidecar with the project's absolute path.
        iiqFile.Update(imagePath);

        // One config per position; a second image at the same position in this cluster makes
        // Dictionary.Add throw.
        imageCluster.SerializedConvertConfigs.Add(position, processSpec.ConvertConfigSerialized);
      }

      var errorClusters = new List<ImageCluster>();

      // A cluster is kept only if it has a file and a config for RGB0 or NIR0, and also for RGB0
      // and RGB1 when stitching, or RGB0 and NIR0 when stacking. Only the count of dropped
      // clusters is reported.
      foreach (var imageCluster in _clusters.Values)
      {
        if (!imageCluster.CanProcess)
        {
          errorClusters.Add(imageCluster);
          _clusters.Remove(imageCluster.Id);
        }
        else if (_options.Stitch && !imageCluster.CanStitch)
        {
          errorClusters.Add(imageCluster);
          _clusters.Remove(imageCluster.Id);
        }
        else if (_options.Stack && !imageCluster.CanStack)
        {
          errorClusters.Add(imageCluster);
          _clusters.Remove(imageCluster.Id);
        }
      }

      if (errorClusters.Count > 0)
      {
        string errMess = Lookup("bad clusters found");
        _errorMessages.Add($"{errorClusters.Count} {errMess}");
      }

      StatusBar.Completed(analyzeStatusId);

      if (_errorMessages.Count > 0)
      {
        // show error messages to tell the user about the issues
        ShowErrors();
        return false;
      }

      return true;
    }

    /// <summary>
    /// Runs on the caller's thread up to the first await, and the stitch and stack path has no
    /// await at all. Exceptions are swallowed here, so failures show up only through the progress
    /// bar, status bar and popups.
    /// </summary>
    public async void Process()
    {
      try
      {
        // Stacking also goes through stitching, because StitchCluster needs RGB0 and RGB1 before
        // it stacks NIR0.
        if (_options.Stack || _options.Stitch)
          ProcessStitchAndStack(_options.Stack);
        else
          await ProcessSingleImages();

        // Clears the cancelling status if Cancel set one.
        if (_statusId != -1)
        {
          StatusBar.Completed(_statusId);
          _statusId = -1;
        }
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// Processes the clusters one at a time, one progress step each. A cluster fails when
    /// StitchCluster returns false or throws, and the number of failures is shown in a popup at the
    /// end.
    /// </summary>
    private void ProcessStitchAndStack(bool stack)
    {
      int errorCount = 0;

      _progress.SetMax(_clusters.Count);
      _progress.SetTextAndProgress("", 0);

      var currentStatusId = -1;

      foreach (var cluster in _clusters.Values)
      {
        if (_cancel)
          break;

        if (currentStatusId != -1)
        {
          StatusBar.Completed(currentStatusId, Lookup("failed"));
        }

        // With only stacking chosen, Analyze does not require RGB1, so it may be missing here;
        // such a cluster then fails in StitchCluster.
        var caption = cluster.GetFile(Position.RGB0).FileName + " + " + cluster.GetFile(Position.RGB1)?.FileName;

        _progress.UpdateProgress(0, caption);

        currentStatusId = StatusBar.Start(Lookup("Processing") + " " + caption);

        bool ok = false;

        try
        {
          ok = StitchCluster(cluster, stack);
        }
        catch (Exception ex)
        {
          Logger.LogWarning($"Stitching failed. Exception: {ex.Message}");
        }

        if (ok)
        {
          _progress.UpdateProgress(1, caption);
        }
        else
        {
          errorCount++;
          StatusBar.Status($"Processing {caption} failed", 30);
          _progress.UpdateProgress(1, caption + " - failed");
        }

        StatusBar.Completed(currentStatusId);
        currentStatusId = -1;
      }

      if (errorCount > 0)
      {
        PopupMessage.Show(MessageNumber.NoMessageNumber, "Processing Using Sidecars", $"{errorCount} out of {_imageList.Count} failed\n\nNo valid sidecar could be found");
      }
    }

    /// <summary>
    /// Converts RGB0 and RGB1 with their own sidecar configs, stitches them, optionally stacks NIR0
    /// onto the result and writes a file named after RGB0. Returns false when RGB1 is missing, when
    /// an existing output is skipped, or when stitching or stacking fails; every return after
    /// conversion first disposes all raw and bitmap images.
    /// </summary>
    private bool StitchCluster(ImageCluster cluster, bool stack)
    {
      if (!cluster.CanStitch)
        return false;

      var iiqFileRGB0 = cluster.GetFile(Position.RGB0);
      var iiqFileRGB1 = cluster.GetFile(Position.RGB1);

      var inFileRGB0 = iiqFileRGB0.FullPath;

      var folder = Path.GetDirectoryName(inFileRGB0);
      Logger.LogDebug("folder: " + folder);

      var outputFolder = "";

      // Example: with source F/A.IIQ and JPEG output the file goes to F/JPG/Stitched/A plus the
      // recipe's extension; otherwise it goes to the recipe's destination root plus Stitched.
      if (_processRecipe.PlaceOutputFilesWithSourceFiles)
      {
        // Folder with Source files
        if (_processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
          outputFolder = folder + Path.DirectorySeparatorChar + "JPG";
        else
          outputFolder = folder + Path.DirectorySeparatorChar + "TIFF";
      }
      else
      {
        outputFolder = _processRecipe.DestinationRootDirectory;
      }

      // Add sub-folder "Stitched"
      var processedDirectoryName = "Stitched";
      var baseName = Path.GetFileNameWithoutExtension(inFileRGB0);
      var extension = _processRecipe.FileTypeToExtension();
      var newName = Path.Join(outputFolder, processedDirectoryName, baseName + "." + extension);

      // Ensure subdirectory + exists
      CreateDirectoryIfItDoesNotExist(Path.Join(outputFolder, processedDirectoryName));

      Logger.LogDebug($"Processing to {Path.GetFileName(newName)}...");

      // Ask behaves like overwrite here. Skip returns false, so the skipped cluster is counted
      // as failed.
      if (File.Exists(newName))
      {
        if (_processRecipe.OverwriteMode == ProcessRecipe.OverwriteModeType.Ask)
        {
          Logger.LogWarning("Sidecar processing does not handle the overwrite ask option, it will be overwritten");
        }

        if (_processRecipe.OverwriteMode == ProcessRecipe.OverwriteModeType.Skip)
        {
          Logger.LogDebug(" skipped - file already exists!");
          return false;
        }
      }

      // Both configs are present, because CanStitch checked that both positions have one.
      var convertConfigRGB0 = ConvertConfig.Deserialize(cluster.SerializedConvertConfigs[Position.RGB0]);
      var convertConfigRGB1 = ConvertConfig.Deserialize(cluster.SerializedConvertConfigs[Position.RGB1]);

      var rawImageLeft = new RawImage(iiqFileRGB0.FullPath);
      var rawImageRight = new RawImage(iiqFileRGB1.FullPath);

      // For JPEG output, both conversions are set to produce RGB bitmaps.
      if (_processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
      {
        convertConfigRGB0.SetOutputFormat(BitmapFormat.RGB);
        convertConfigRGB1.SetOutputFormat(BitmapFormat.RGB);
      }

      var statusId = StatusBar.Start(Lookup("Processing") + " " + iiqFileRGB0.FileName);
      // Reset before each conversion. The value left by the stitcher, or by the NIR conversion
      // when stacking, is the one the JPEG writer may use.
      double outputFocalLength = 0;
      var leftBitmapImage = rawImageLeft.Convert(convertConfigRGB0, ref outputFocalLength);
      StatusBar.Completed(statusId);

      statusId = StatusBar.Start(Lookup("Processing") + " " + iiqFileRGB1.FileName);
      outputFocalLength = 0;
      var rightBitmapImage = rawImageRight.Convert(convertConfigRGB1, ref outputFocalLength);
      StatusBar.Completed(statusId);

      statusId = StatusBar.Start(Lookup("Stitching") + " " + iiqFileRGB0.FileName + " + " + iiqFileRGB1.FileName);

      var result = StitchImages(rawImageLeft, leftBitmapImage, rawImageRight, rightBitmapImage, ref outputFocalLength);

      StatusBar.Completed(statusId);
      // A null image means the stitcher did not return OK or threw; all four images are released
      // and the cluster fails.
      if (result.Image == null)
      {
        if (!string.IsNullOrEmpty(result.ErrorMessage))
          Logger.LogWarning("Stitching Error: " + result.ErrorMessage);

        rawImageLeft?.Dispose();
        rawImageRight?.Dispose();
        leftBitmapImage?.Dispose();
        rightBitmapImage?.Dispose();
        return false;
      }

      var stitchedImage = result.Image;

      if (stack)
      {
        // NIR0 and its config exist here, because Analyze requires them whenever stacking is on.
        var iiqFileNIR0 = cluster.GetFile(Position.NIR0);
        var convertConfigNIR0 = ConvertConfig.Deserialize(cluster.SerializedConvertConfigs[Position.NIR0]);
        var rawImageNIR = new RawImage(iiqFileNIR0.FullPath);

        if (_processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
        {
          convertConfigRGB0.SetOutputFormat(BitmapFormat.RGB);
          convertConfigRGB1.SetOutputFormat(BitmapFormat.RGB);
        }

        statusId = StatusBar.Start(Lookup("Processing") + " " + iiqFileNIR0.FileName);
        outputFocalLength = 0;
        var irBitmapImage = rawImageNIR.Convert(convertConfigNIR0, ref outputFocalLength);
        StatusBar.Completed(statusId);

        statusId = StatusBar.Start(Lookup("Stacking") + " " + iiqFileRGB0.FileName + " " + iiqFileRGB1.FileName + " " + iiqFileNIR0.FileName);

        StackingOutput outputImages = null;

        // Only the RGBI output is requested. The same GeometricCorrection instance is passed for
        // both inputs.
        var stacking = new Stacking();
        outputImages = new StackingOutput();
        outputImages.hasIrgBitmap = false;
        outputImages.hasRgbiBitmap = true;
        outputImages.hasNdviBitmap = false;

        GeometricCorrection slaveToMaster = new GeometricCorrection();

        bool stacked = false;
        try
        {
          Logger.LogInformation("Stacking");
          stacking.DoStacking(stitchedImage, slaveToMaster, irBitmapImage, slaveToMaster, outputImages);
          var stackerResult = stacking.GetLastResult();
          if (stackerResult != StackerResult.OK)
          {
            Logger.LogWarning($"Stacking failed with code {stackerResult}");
          }
          else
          {
            StatusBar.Completed(statusId);
            stacked = true;
          }
        }
        catch (Exception ex)
        {
          Logger.LogWarning($"Stacking failed with code exception: {ex.Message}");
        }

        // A failed stack, by its result or by an exception, releases the images and fails the file.
        if (!stacked)
        {
          StatusBar.Completed(statusId, Lookup("Failed") ?? "");
          rawImageNIR?.Dispose();
          irBitmapImage?.Dispose();
          rawImageLeft?.Dispose();
          rawImageRight?.Dispose();
          leftBitmapImage?.Dispose();
          rightBitmapImage?.Dispose();
          stitchedImage?.Dispose();
          return false;
        }

        rawImageNIR?.Dispose();
        irBitmapImage?.Dispose();
        // The stacked image is written in place of the plain stitched one.
        stitchedImage.Dispose();
        stitchedImage = outputImages.rgbiBitmap;
      }

      statusId = StatusBar.Start(Lookup("Writing file") + " " + newName);

      // JPEG settings come from the recipe. The focal length is overwritten only when the recipe
      // asks for it, and any distortion type other than Pix4d maps to None.
      if (_processRecipe.OutputFileType == ProcessRecipe.FileType.Jpeg)
      {
        var jpegConfig = new JpegConfig();
        jpegConfig.quality = _processRecipe.JpegQuality;

        if (_processRecipe.JpegOverwriteFocalLength)
          jpegConfig.commonConfig.overWriteOutputFocalLength = outputFocalLength;

        jpegConfig.commonConfig.includeMetricCalibration = _processRecipe.JpegIncludeMetricCalibration;

        switch (_processRecipe.JpegIncludeDistortionParameters)
        {
          case ProcessRecipe.JpegDistortionType.None:
            jpegConfig.commonConfig.includeDistortionParameters = DistortionParamType.None;
            break;

          case ProcessRecipe.JpegDistortionType.Pix4d:
            jpegConfig.commonConfig.includeDistortionParameters = DistortionParamType.Pix4d;
            break;
          default:
            jpegConfig.commonConfig.includeDistortionParameters = DistortionParamType.None;
            break;

        }

        rawImageLeft.WriteAsJpeg(newName, stitchedImage, jpegConfig);
      }
      else if (_processRecipe.OutputFileType == ProcessRecipe.FileType.Tiff)
      {
        var tiffConfig = new TiffConfig();
        rawImageLeft.WriteAsTiff(newName, stitchedImage, tiffConfig);
      }
      else
      {
        // For any other output type nothing is written, and the method still returns true.
        Logger.LogInformation("Cannot convert stitched IIQ to IIQ");
      }


      StatusBar.Completed(statusId);

      rawImageLeft?.Dispose();
      rawImageRight?.Dispose();
      leftBitmapImage?.Dispose();
      rightBitmapImage?.Dispose();
      stitchedImage?.Dispose();

      return true;
    }

    /// <summary>
    /// Runs one stitch with a disposable Stitching instance, seeded with the last fine calibration.
    /// Image is set only for an OK result; an exception yields a result that carries its message
    /// and the stitcher's last code.
    /// </summary>
    private StitchingResult StitchImages(RawImage leftIiq, IBitmapImage leftBitmap, RawImage rightIiq, IBitmapImage rightBitmap, ref double outputFocalLength)
    {
      Logger.LogInformation("Stitching");

      using (Stitching stitching = new Stitching())
      {
        try
        {
          if (mLatestStitchingFineCalibration != null)
            stitching.SetFineCalibration(mLatestStitchingFineCalibration);

          var stitchingMetrics = new StitchingMetrics();

          var stitchedImage = stitching.DoStitching(leftIiq, leftBitmap, rightIiq, rightBitmap, ref stitchingMetrics, ref outputFocalLength);

          if (stitching.GetLastResult() == StitcherResult.OK)
            mLatestStitchingFineCalibration = stitching.GetFineCalibration();
          else if (stitching.GetLastResult() == StitcherResult.NO_MATCHING_PAIRS_FOUND)
            mLatestStitchingFineCalibration = null;

          var stitchingResult = new StitchingResult() { Result = stitching.GetLastResult(), Calibration = stitching.GetFineCalibration(), };

          if (stitchingResult.Result != StitcherResult.OK)
          {
            stitchingResult.Image = null;
          }
          else
          {
            stitchingResult.Image = stitchedImage;
          }

          return stitchingResult;
        }
        catch (Exception ex)
        {
          var stitchingResult = new StitchingResult()
          {
            Image = null,
            Result = stitching.GetLastResult(),
            Calibration = null,
            ErrorMessage = ex.Message
          };

          return stitchingResult;
        }
      }
    }


    /// <summary>
    /// Processes each image alone through ProcessManager.ProcessFile, using the convert config from
    /// its sidecar. A missing sidecar or an empty config counts as a failure, and the failure count
    /// is shown at the end.
    /// </summary>
    private async Task<bool> ProcessSingleImages()
    {
      var noOfFailingImages = 0;

      _progress.SetMax(_imageList.Count);
      _progress.SetTextAndProgress("", 0);

      foreach (var imageData in _imageList)
      {
        if (_cancel)
          break;

        _progress.UpdateProgress(0, imageData.Name ?? "");

        var processOk = false;

        ProcessSpec processSpec;
        if (GetSideCar(imageData, out processSpec))
        {
          var hasConvertConfig = true;
          if (string.IsNullOrEmpty(processSpec.ConvertConfigSerialized))
            hasConvertConfig = false;
          if (hasConvertConfig)
          {
            // The shared recipe is changed for every image, so after the loop it holds the last
            // image's config.
            _processRecipe.ConvertConfigSerialized = processSpec.ConvertConfigSerialized;
            var result = await _processManager.ProcessFile(imageData.AbsoluteRawPath, _processRecipe, imageData);
            processOk = result.Item1;
          }
        }

        if (processOk)
        {
          _progress.UpdateProgress(1, imageData.Name ?? "");
        }
        else
        {
          noOfFailingImages++;
          StatusBar.Status("Processing " + Path.GetFileName(imageData.AbsoluteRawPath) + " failed - no valid sidecar found", 30);
          _progress.UpdateProgress(1, imageData.Name + " - no valid sidecar found");
        }

      }

      if (noOfFailingImages > 0)
      {
        await PopupMessage.Show(MessageNumber.NoMessageNumber, "Processing Using Sidecars", $"{noOfFailingImages} out of {_imageList.Count} failed\n\nNo valid sidecar could be found");
        return false;
      }

      return true;
    }

    /// <summary>
    /// Example: folder/A.IIQ maps to folder/A.json in the same folder.
    /// </summary>
    private string GetSideCarFileName(ImageData imageData)
    {
      var folder = System.IO.Path.GetDirectoryName(imageData.AbsoluteRawPath);
      Logger.LogDebug("folder: " + folder);

      var baseName = Path.GetFileNameWithoutExtension(imageData.AbsoluteRawPath);

      var extension = "json";

      return Path.Join(folder, baseName + "." + extension);
    }

    /// <summary>
    /// Returns false with a null spec when the file is missing, cannot be read or does not parse
    /// into a ProcessSpec. Read errors are logged here and parse errors inside
    /// ProcessSpec.Deserialize.
    /// </summary>
    private bool GetSideCar(ImageData imageData, out ProcessSpec spec)
    {
      var sideCarFile = GetSideCarFileName(imageData);

      if (File.Exists(sideCarFile))
      {
        try
        {
          var json = File.ReadAllText(sideCarFile);
          spec = ProcessSpec.Deserialize(json);
          return spec != null;
        }
        catch (Exception e)
        {
          Logger.LogWarning("Unable to read sidecar " + sideCarFile + ". Exception: " + e.Message);
        }
      }

      spec = null;
      return false;
    }

    /// <summary>
    /// Lists at most twelve messages. i is tested after each append, so the twelfth message (i at
    /// 11) adds the " :" marker and ends the loop.
    /// </summary>
    private void ShowErrors()
    {
      if (_errorMessages.Count > 0)
      {
        var sb = new StringBuilder();

        sb.AppendLine($"{_errorMessages.Count} {Lookup("Errors found")}:");
        sb.AppendLine("");

        var i = 0;
        foreach (var errMsg in _errorMessages)
        {
          sb.AppendLine(errMsg);
          if (i++ > 10)
          {
            sb.AppendLine(" :");
            break;
          }
        }
        PopupMessage.Show(MessageNumber.NoMessageNumber, Lookup("Processing SideCars"), sb.ToString());
      }
    }

    private string Lookup(string message)
    {
      return Strings.Lookup("Generic", message);
    }

    /// <summary>
    /// Returns true only when it created the folder.
    /// </summary>
    private bool CreateDirectoryIfItDoesNotExist(string folder)
    {
      if (Directory.Exists(folder) || folder == null)
        return false;

      Directory.CreateDirectory(folder);
      return true;
    }
  }

  /// <summary>
  /// Groups files from related sidecars by position and keeps one serialized convert config per
  /// position. Files are matched by the hash of their lower-cased name, so matching ignores case.
  /// </summary>
  internal class ImageCluster
  {
    public string Type { get; set; }

    private Dictionary<Position, IIQFile> Files { get; } = new Dictionary<Position, IIQFile>();
    public Dictionary<Position, string> SerializedConvertConfigs { get; } = new Dictionary<Position, string>();

    public void AddFile(IIQFile iiqFile)
    {
      if (iiqFile == null)
        return;

      if (string.IsNullOrEmpty(iiqFile.FileName))
        return;

      // Only a new position changes the cluster. Id becomes the sum of all file ids, so clusters
      // with the same file names get the same Id whatever order the files were added in.
      if (Files.TryAdd(iiqFile.Position, iiqFile))
      {
        int newHashCode = 0;
        foreach (var file in Files.Values)
        {
          newHashCode += file.Id;
        }

        Id = newHashCode;
      }
      else
      {
        Logger.LogWarning($"Adding a file to a cluster, that is already there ({iiqFile.FileName})");
      }
    }

    public IIQFile GetFile(Position position)
    {
      if (Files.TryGetValue(position, out var value))
        return value;

      return null;
    }

    public IIQFile GetFile(string fileName, out Position position)
    {
      position = Position.Unknown;

      var hashCode = fileName.ToLower().GetHashCode();

      foreach (var pair in Files)
      {
        if (hashCode == pair.Value.Id)
        {
          position = pair.Key;
          return pair.Value;
        }
      }

      return null;
    }

    public bool HasFile(string fileName)
    {
      if (string.IsNullOrEmpty(fileName))
        return false;

      var hashCode = fileName.ToLower().GetHashCode();

      foreach (var pair in Files)
      {
        if (hashCode == pair.Value.Id)
        {
          return true;
        }
      }

      return false;
    }

    /// <summary>
    /// A position is usable only with both a file and a config; a file named by a sidecar whose own
    /// image is not in the list gets no config.
    /// </summary>
    private bool IsDataOk(Position position)
    {
      if (!Files.ContainsKey(position))
        return false;

      if (!SerializedConvertConfigs.ContainsKey(position))
        return false;

      return true;
    }

    public int Id { get; private set; }

    /// <summary>
    /// Example: a cluster with RGB0 and NIR0 data but no RGB1 can be processed and stacked but not
    /// stitched.
    /// </summary>
    public bool CanProcess => IsDataOk(Position.RGB0) || IsDataOk(Position.NIR0);
    public bool CanStitch => IsDataOk(Position.RGB0) && IsDataOk(Position.RGB1);
    public bool CanStack => IsDataOk(Position.RGB0) && IsDataOk(Position.NIR0);
  }


  /// <summary>
  /// One cluster member: its position, the path as last set, and an Id equal to the hash of its
  /// lower-cased file name.
  /// </summary>
  internal class IIQFile
  {
    public IIQFile(Position position, string fullPath)
    {
      this.Position = position;
      FullPath = fullPath;
      // For a null path, Path.GetFileName returns null and ToLower throws. The catch leaves an
      // empty name and Id 0, which AddFile then ignores.
      try
      {
        FileName = Path.GetFileName(fullPath);
        Id = FileName.ToLower().GetHashCode();
      }
      catch (Exception e)
      {
        Logger.LogWarning($"Creating IIQ file with invalid filename {fullPath}. Exception: {e.Message}");
        FileName = string.Empty;
        Id = 0;
      }
    }

    public void Update(string fullPath)
    {
      // Exact, case-sensitive comparison, unlike the case-insensitive Id lookup.
      if (Path.GetFileName(fullPath) == FileName)
      {
        FullPath = fullPath;
      }
      else
      {
        Logger.LogWarning("Trying to update an IIQFile with a different filename");
      }
    }

    public int Id { get; set; }
    public string FileName { get; set; }
    public string FullPath { get; set; }
    public Position Position { get; set; }
  }

  public class StitchingResult
  {
    /// <summary>
    /// The actual data of the Stitching result.
    /// </summary>
    public IBitmapImage Image { get; set; }

    /// <summary>
    /// A Stitcher result code - OK is 1, any other value is an error or a warning.
    /// </summary>
    public StitcherResult Result { get; set; }

    /// <summary>
    /// Calibration data used or generated by the Stitching Algorithm.
    /// </summary>
    public byte[] Calibration { get; set; }

    /// <summary>
    /// Optional error message - if an exception occurs
    /// </summary>
    public string ErrorMessage { get; set; }

    /// <summary>
    /// Flag if it's an error
    /// </summary>
    public bool HasError { get; set; }

    /// <summary>
    /// Flag if it's an warning
    /// </summary>
    public bool HasWarning { get; set; }

    /// <summary>
    /// A Message from Stitcher Lib of the Result (or Exception)
    /// </summary>
    public string GetMessageFromResult { get; set; }
  }
}
