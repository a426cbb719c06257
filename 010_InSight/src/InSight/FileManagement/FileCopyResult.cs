using System.Collections.Generic;

namespace InSight.FileManagement;

/// <summary>
/// The outcome of one copy job: the files copied (and where to), those already at the
/// destination, those that failed, and whether the job ran to its end.
/// </summary>
internal class FileCopyResult
{
  /// <summary>False once the job is cancelled or stopped by an exception.</summary>
  public bool Success { get; set; } = true;
  public bool IsCancelled { get; set; }
  public bool IsException { get; set; }
  public List<string> FilesCopiedList { get; } = new();
  public List<string> DestinationPathList { get; } = new();
  public List<string> FilesAlreadyExistList { get; } = new();
  public List<string> FilesFailedList { get; } = new();
}
