/*
 * Copies image files into the destination root directory of an import recipe on a background task
 * and collects each file's outcome in a FileCopyResult. StartCopy resolves the recipe, raises
 * IsRunningEvent(true) on the UI thread and starts ExecuteCopy with Task.Run. ExecuteCopy calls
 * CopyFile per path and ends in OnComplete, which closes the progress bar and posts
 * IsRunningEvent(false) and the callback to the UI thread. StopCopy, also run on application
 * termination, cancels the token the loop polls; the _task field tracks the single job.
 */
using InSight.Import;
using P1Infrastructure.DataEvents;
using P1WindowsFoundation.UiProgressBar;

using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1Infrastructure.Utils;
using InSight.EventGroups;
using P1Infrastructure.Logging;
using InSight.Project;
using InSight.UiStatusBar;

namespace InSight.FileManagement;
internal class FileCopyManager : IDisposable
{
  /// <summary>
  /// Outcome of StartCopy; only JobStarted means a copy task was launched.
  /// </summary>
  public enum ReturnCode
  {
    JobStarted,
    JobAlreadyRunning,
    DestinationDirectoryDoesNotExist
  }
  private Task _task;
  private CancellationTokenSource _cancellationToken;
  public event Action<bool> IsRunningEvent;
  private bool _disposedValue;
  private ImageDataFactory _imageDataFactory;
  private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
  /// <summary>
  /// Hooks StopCopy to application termination; Dispose removes this subscription again.
  /// </summary>
  public FileCopyManager(UiConfigurationEventGroup uiConfigurationEventGroup)
  {
    _imageDataFactory = new ImageDataFactory();
    _uiConfigurationEventGroup = uiConfigurationEventGroup;
    Termination.OnBeginTerminate += StopCopy;
  }

  public ReturnCode StartCopy(IProgressBar progress, List<string> fileList, Action<FileCopyResult> onCompletion, ImportRecipe recipe = null)
  {
    if (_task != null && _task.Status == TaskStatus.Running)
    {
      Logger.LogInformation("Copy task is already running");
      return ReturnCode.JobAlreadyRunning;
    }
    if (recipe == null)
    {
      recipe = GetCurrentRecipe();
    }
    if (!Directory.Exists(recipe.DestinationRootDirectory))
    {
      return ReturnCode.DestinationDirectoryDoesNotExist;
    }

    _cancellationToken = new CancellationTokenSource();
    var token = _cancellationToken.Token;
    Execute.BeginOnUIThread(() => IsRunningEvent?.Invoke(true));
    _task = Task.Run(() => ExecuteCopy(_cancellationToken.Token, progress, fileList, recipe, onCompletion), token);

    return ReturnCode.JobStarted;
  }

  /// <summary>
  /// Picks the recipe whose name equals the selected name and falls back to the first recipe when
  /// none matches; an empty list makes that fallback throw.
  /// </summary>
  private ImportRecipe GetCurrentRecipe()
  {
    var recipeName = _uiConfigurationEventGroup.SelectedImportRecipe.Data;
    var recipeList = _uiConfigurationEventGroup.ImportRecipes.Data;
    var recipe = recipeList.FirstOrDefault(r => r.Name == recipeName);
    if (recipe == null)
    {
      recipe = recipeList[0];
    }
    return recipe;
  }

  /// <summary>
  /// Cancellation is cooperative, so the worker stops only after the file it is copying. Clearing
  /// _task makes IsRunning false at once and lets a new job start before the old worker returns.
  /// </summary>
  public void StopCopy()
  {
    if (_cancellationToken != null)
    {
      Logger.LogDebug("Stop copying");
      try
      {
        if (!_cancellationToken.IsCancellationRequested)
        {
          _cancellationToken.Cancel();
          _task = null;
        }
      }
      catch (Exception e)
      {
        Logger.LogDebug("Copy cancellation failed: " + e.Message);
      }
    }
  }

  /// <summary>
  /// Runs on the worker thread. The bar gets one step per file plus one, with the first step set at
  /// once: for 3 files the maximum is 4, starting at 1 and ending at 4. Any exception outside
  /// CopyFile marks the result failed with IsException set.
  /// </summary>
  private void ExecuteCopy(CancellationToken cancellation, IProgressBar progress, List<string> fileList, ImportRecipe recipe, Action<FileCopyResult> onCompletion)
  {
    var result = new FileCopyResult();
    try
    {

      progress.SetMax(fileList.Count + 1);
      progress.SetTextAndProgress(Strings.Lookup("Generic", "Copying files") + "...", 1);

      foreach (var filePath in fileList)
      {
        CopyFile(filePath, recipe, result);
        progress.IncrementProgress();

        // Checked after each file, so a cancelled job still reports the files already copied.
        if (cancellation.IsCancellationRequested)
        {
          result.Success = false;
          result.IsCancelled = true;
          OnComplete(onCompletion, result, progress);
          return;
        }
      }

    }
    catch (Exception e)
    {
      Logger.LogInformation("Copy job failed with an exception. Exception " + e.Message);
      result.Success = false;
      result.IsException = true;
    }

    OnComplete(onCompletion, result, progress);
  }

  /// <summary>
  /// Files that TryCreateImageData rejects are skipped without entering any result list. Existing
  /// destination files are never overwritten and go to FilesAlreadyExistList; copy errors go to
  /// FilesFailedList. Every file lands directly in the destination root under its own name.
  /// </summary>
  private void CopyFile(string filePath, ImportRecipe importRecipe, FileCopyResult result)
  {
    var id = StatusBar.Status("Copy " + filePath, 10);
    try
    {
      if (!_imageDataFactory.TryCreateImageData(filePath, out var imageData, out var error))
      {
        return;
      }

      var destinationFolders = importRecipe.DestinationRootDirectory;
      var fileName = Path.GetFileName(filePath);
      var destinationFilePath = Path.Join(destinationFolders, fileName);

      CreateDirectoryIfItDoesNotExist(Path.Join(destinationFolders));

      if (File.Exists(destinationFilePath))
      {
        result.FilesAlreadyExistList.Add(filePath);
        return;
      }

      File.Copy(filePath, destinationFilePath);

      result.FilesCopiedList.Add(filePath);
      result.DestinationPathList.Add(destinationFilePath);
    }
    catch (Exception e)
    {
      result.FilesFailedList.Add(filePath);
      Logger.LogWarning("Unable to copy file " + filePath + ". Exception: " + e.Message);
    }

    StatusBar.Done(id);
  }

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

  private void OnComplete(Action<FileCopyResult> onCompletion, FileCopyResult result, IProgressBar progress)
  {
    progress.Close();
    // Both notifications are posted to the UI thread, so listeners there never run on the worker
    // thread. A worker whose task has been replaced by a newer job leaves that job's state alone.
    if (_task == null || _task.Id == Task.CurrentId)
    {
      _task = null;
      Execute.BeginOnUIThread(() => IsRunningEvent?.Invoke(false));
    }
    Execute.BeginOnUIThread(() => { onCompletion.Invoke(result); });
  }


  #region IDisposable
  protected virtual void Dispose(bool disposing)
  {
    if (!this._disposedValue)
    {
      if (disposing)
      {
        Termination.OnBeginTerminate -= StopCopy;
        if (IsRunning)
        {
          StopCopy();
        }
      }
      this._disposedValue = true;
    }
  }

  public void Dispose()
  {
    this.Dispose(disposing: true);
    /*
     * Inform the garbage collector that it no longer needs to finalize this object.
     */
    GC.SuppressFinalize(this);
  }

  /// <summary>
  /// True from the start of a job until its worker finishes or StopCopy clears the task.
  /// </summary>
  public bool IsRunning => _task != null;
  #endregion
}
