/*
 * Searches a directory tree on a background task for .IIQ files, keyed by file name, and hands
 * back each file's name, full path and creation time through a callback on the UI thread.
 * StartSearch launches FindImageFiles with Task.Run; FindImageFiles walks the tree through the
 * lazy breadth-first GetFiles iterator, then reads creation dates while polling the cancellation
 * token. StopSearch, hooked to application termination until Dispose, cancels that token. A
 * completed search also stores its results in FileInformationList and DuplicateList.
 */
using InSight.UiStatusBar;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using P1WindowsFoundation.UiProgressBar;
using System.Windows.Input;
using Caliburn.Micro;


namespace InSight.FileManagement;
internal struct FileInformation(string name, string path, DateTime creationDate)
{
  public string Name { get; set; } = name;
  public string Path { get; set; } = path;
  public DateTime Date { get; set; } = creationDate;
}

internal class FileSearch : IDisposable
{
  private string _path;
  /// <summary>
  /// For each file name found more than once, holds the path kept in the result, not the later
  /// duplicates; set only when a search completes.
  /// </summary>
  public List<string> DuplicateList { get; private set; }

  public List<FileInformation> FileInformationList { get; private set; }

  private Task _task;
  private CancellationTokenSource _cancellationToken;


  public FileSearch(string path)
  {
    _path = path;
    Termination.OnBeginTerminate += StopSearch;
  }

  /// <summary>
  /// Returns false without starting anything when the root directory is missing or a search is
  /// still executing.
  /// </summary>
  public bool StartSearch(Action<List<FileInformation>> onCompletion, IProgressBar progressBar = null)
  {
    if (!Directory.Exists(_path))
    {
      Logger.LogInformation("Directory " + _path + " does not exist - no search started");
      return false;
    }

    if (_task != null && _task.Status == TaskStatus.Running)
    {
      Logger.LogInformation("Search task is already running");
      return false;
    }

    _cancellationToken = new CancellationTokenSource();
    var token = _cancellationToken.Token;
    _task = Task.Run(() => FindImageFiles(token, onCompletion, progressBar), token);

    return true;
  }

  public void StopSearch()
  {
    if (_cancellationToken != null)
    {
      Logger.LogDebug("Stop looking for IIQ files");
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
        Logger.LogDebug("Search cancellation failed: " + e.Message);
      }
    }
  }

  /// <summary>
  /// When two files share a name, the first one yielded wins; since GetFiles is breadth-first, that
  /// is the one nearest the root. On cancellation the callback receives null and the public lists
  /// keep their previous values.
  /// </summary>
  public void FindImageFiles(CancellationToken cancellation, Action<List<FileInformation>> onCompletion, IProgressBar progressBar = null)
  {
    progressBar?.SetMax(100);
    progressBar?.SetTextAndProgress(Strings.Lookup("Generic", "Find Images"), 1);

    var files = new Dictionary<string, string>();
    var duplicateFiles = new List<string>();

    // Error logging may happen during this call
    foreach (var path in GetFiles(_path, "*.IIQ"))
    {
      try
      {
        var fileName = Path.GetFileName(path);
        if (!files.TryAdd(fileName, path))
        {
          var existingPath = files[fileName];
          if (!duplicateFiles.Contains(files[fileName]))
          {
            duplicateFiles.Add(files[fileName]);
          }
        }
      }
      catch (Exception ex)
      {
        Logger.LogWarning("Exception: " + ex.Message);
      }
    }

    if (duplicateFiles.Count > 0)
    {
      var duplicateNameList = duplicateFiles.Distinct().ToList();
      StatusBar.Status($"Searching for IIQ files, {duplicateNameList.Count()} duplicate file names found", 10);
    }

    Logger.LogDebug($"{files.Count} IIQ files found");

    progressBar?.SetTextAndProgress(Strings.Lookup("Generic", "Get Image Information"), 2);
    // The second phase gets one step per 100 files: for 250 files the maximum is 4 and increments
    // come at counters 0, 100 and 200.
    progressBar?.SetMax(2 + (files.Count / 100));

    var fileList = new List<FileInformation>();
    var progressCounter = 0;
    foreach (var file in files)
    {
      try
      {
        var date = File.GetCreationTime(file.Value);
        fileList.Add(new FileInformation(file.Key, file.Value, date));

        // Checked only after a date was read, so cancellation is noticed in this second phase, not
        // while the tree is being walked.
        if (cancellation.IsCancellationRequested)
        {
          OnComplete(onCompletion, null);
          return;
        }

        if (progressCounter++ % 100 == 0)
        {
          progressBar?.IncrementProgress();
        }
      }
      catch (Exception ex)
      {
        Logger.LogWarning("Exception: " + ex.Message);
      }
    }

    DuplicateList = duplicateFiles;
    FileInformationList = fileList;
    OnComplete(onCompletion, fileList);
    return;
  }

  private void OnComplete(Action<List<FileInformation>> onCompletion, List<FileInformation> fileList)
  {
    // A worker whose task has been replaced by a newer search leaves that search's state alone.
    if (_task == null || _task.Id == Task.CurrentId)
    {
      _task = null;
    }
    Execute.BeginOnUIThread(() => { onCompletion.Invoke(fileList); });
  }

  /// <summary>
  /// Visits directories breadth-first with a queue and yields matching files lazily. A directory
  /// whose listing throws is logged and skipped, and its subdirectories are enqueued only if
  /// GetDirectories succeeds.
  /// </summary>
  private IEnumerable<string> GetFiles(string path,
                        string pattern)
  {
    var queue = new Queue<string>();
    queue.Enqueue(path);
    while (queue.Count > 0)
    {
      path = queue.Dequeue();
      try
      {
        foreach (string subDir in Directory.GetDirectories(path))
        {
          queue.Enqueue(subDir);
        }
      }
      catch (Exception ex)
      {
        Logger.LogWarning("Exception during search for IIQ files: " + ex.Message);
      }
      string[] files = null;
      try
      {
        files = Directory.GetFiles(path, pattern);
      }
      catch (Exception ex)
      {
        Logger.LogWarning("Exception during search for IIQ files: " + ex.Message);
      }
      if (files != null)
      {
        for (int i = 0; i < files.Length; i++)
        {
          yield return files[i];
        }
      }
    }
  }

  #region IDisposable
  private bool disposedValue;

  protected virtual void Dispose(bool disposing)
  {
    if (!this.disposedValue)
    {
      if (disposing)
      {
        Termination.OnBeginTerminate -= StopSearch;
        if (IsRunning)
        {
          StopSearch();
        }
      }
      this.disposedValue = true;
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
  /// True from StartSearch until the worker completes or StopSearch clears the task.
  /// </summary>
  public bool IsRunning => _task != null;
  #endregion
}
