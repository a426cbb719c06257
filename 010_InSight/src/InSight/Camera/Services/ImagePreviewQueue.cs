/*
 * Each camera gets a bounded channel; Enqueue writes file paths into it, and a background consumer
 * started by Start reads them one at a time. For each file it calls
 * ImagePreviewService.ExtractPreview and raises PreviewReady with the thumbnail, metadata and
 * capture context, or raises PreviewFailed. Stop cancels the consumer and completes the writer,
 * and Start builds a fresh channel and token source before running the loop again.
 */
using P1Infrastructure.Logging;
using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using System.Windows.Media.Imaging;

namespace InSight.Camera.Services;

#region Queue Item

/// <summary>
/// Queue item for preview extraction
/// </summary>
internal class PreviewQueueItem
{
    /// <summary>
    /// These are set by Enqueue, which fills in CaptureContext.Default when no context is passed,
    /// so consumers never see them null.
    /// </summary>
    public string FilePath { get; init; } = null!;
    public string CameraId { get; init; } = null!;
    public CaptureContext CaptureContext { get; init; } = null!;
}

#endregion

/// <summary>
/// Bounded preview queue for extracting thumbnails and metadata from saved images.
/// Extracts preview data in background for enqueued files.
/// </summary>
public class ImagePreviewQueue : IDisposable
{
    #region Fields

    private readonly string _cameraId;
    private Channel<PreviewQueueItem> _channel = null!;
    private CancellationTokenSource _cancellationTokenSource = null!;
    private Task? _consumerTask;
    private bool _isRunning;

    #endregion

    #region Constructor

    public ImagePreviewQueue(string cameraId)
    {
        _cameraId = cameraId;
        CreateChannel();
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Start the preview extraction queue
    /// </summary>
    public void Start()
    {
        if (_isRunning)
            return;

        // Items enqueued before Start go into the channel this call replaces, so they are never
        // read.
        CreateChannel(); // Always create a fresh channel on start

        _isRunning = true;
        // The loop is given the token of the source just created, so a later Stop cancels exactly
        // this run.
        _consumerTask = Task.Run(() => ConsumerLoop(_cancellationTokenSource.Token));
        Logger.LogDebug($"ImagePreviewQueue [{_cameraId}]: Started");
    }

    /// <summary>
    /// Creates a new Channel and CancellationTokenSource (disposing any previous token source)
    /// </summary>
    private void CreateChannel()
    {
        _cancellationTokenSource?.Dispose();

        // With capacity 20 and DropOldest, a full channel discards its oldest waiting item to take
        // the new one. For example, 25 enqueues with no reads leave the last 20 files.
        _channel = Channel.CreateBounded<PreviewQueueItem>(new BoundedChannelOptions(20)
        {
            FullMode = BoundedChannelFullMode.DropOldest
        });
        _cancellationTokenSource = new CancellationTokenSource();
    }

    /// <summary>
    /// Stop the preview extraction queue
    /// </summary>
    public void Stop()
    {
        if (!_isRunning)
            return;

        _isRunning = false;
        // Cancelling before completing the writer ends ReadAllAsync through
        // OperationCanceledException, so files still waiting in the channel are not extracted.
        _cancellationTokenSource.Cancel();

        try
        {
            _channel.Writer.TryComplete();
            // Stop waits at most two seconds for the loop to finish and then returns even if it is
            // still running.
            _consumerTask?.Wait(TimeSpan.FromSeconds(2));
        }
        catch (AggregateException) { }

        Logger.LogDebug($"ImagePreviewQueue [{_cameraId}]: Stopped");
    }

    /// <summary>
    /// Enqueue a file for preview extraction
    /// </summary>
    /// <param name="filePath">Path to the saved image file</param>
    /// <param name="captureContext">Capture context to propagate (defaults to CaptureContext.Default)</param>
    public void Enqueue(string filePath, CaptureContext? captureContext = null)
    {
        if (string.IsNullOrEmpty(filePath))
            return;

        var item = new PreviewQueueItem
        {
            FilePath = filePath,
            CameraId = _cameraId,
            CaptureContext = captureContext ?? CaptureContext.Default
        };

        // Once Stop has completed the writer, writes fail and the file is dropped with only this
        // warning.
        if (!_channel.Writer.TryWrite(item))
        {
            Logger.LogWarning($"ImagePreviewQueue [{_cameraId}]: Queue full, dropped {System.IO.Path.GetFileName(filePath)}");
        }
    }

    #endregion

    #region Events

    /// <summary>
    /// Raised when preview is ready
    /// </summary>
    public event Action<PreviewReadyEventArgs>? PreviewReady;

    /// <summary>
    /// Raised when preview extraction fails
    /// </summary>
    public event Action<string, Exception?>? PreviewFailed;

    #endregion

    #region Private Methods

    /// <summary>
    /// Consumer loop that reads from the channel and extracts previews
    /// </summary>
    private async Task ConsumerLoop(CancellationToken cancellationToken)
    {
        Logger.LogDebug($"ImagePreviewQueue [{_cameraId}]: Consumer loop started");

        try
        {
            // The loop ends when the token is cancelled, or when the writer is completed and the
            // channel has been drained.
            await foreach (var item in _channel.Reader.ReadAllAsync(cancellationToken))
            {
                try
                {
                    // A missing file is skipped with a warning only; PreviewFailed is not raised
                    // for it.
                    if (!System.IO.File.Exists(item.FilePath))
                    {
                        Logger.LogWarning($"ImagePreviewQueue [{_cameraId}]: File not found: {item.FilePath}");
                        continue;
                    }

                    var previewResult = ImagePreviewService.ExtractPreview(item.FilePath);

                    if (previewResult != null)
                    {
                        var args = new PreviewReadyEventArgs
                        {
                            FilePath = item.FilePath,
                            CameraId = item.CameraId,
                            Thumbnail = previewResult.Thumbnail,
                            MetaData = previewResult.MetaData,
                            ExposureDeviation = previewResult.ExposureDeviation,
                            ExposureDeviationValid = previewResult.ExposureDeviationValid,
                            CaptureContext = item.CaptureContext
                        };
                        // Handlers run synchronously on the consumer thread and delay the next
                        // item. If a handler throws, the catch below raises PreviewFailed for a
                        // file whose preview was extracted.
                        PreviewReady?.Invoke(args);

                        Logger.LogDebug($"ImagePreviewQueue [{_cameraId}]: Preview extracted for {System.IO.Path.GetFileName(item.FilePath)}");
                    }
                    else
                    {
                        Logger.LogWarning($"ImagePreviewQueue [{_cameraId}]: Failed to extract preview from {System.IO.Path.GetFileName(item.FilePath)}");
                        // A null result is reported with a null exception, so handlers can tell it
                        // apart from a thrown error.
                        PreviewFailed?.Invoke(item.FilePath, null);
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"ImagePreviewQueue [{_cameraId}]: Error extracting preview: {ex.Message}");
                    PreviewFailed?.Invoke(item.FilePath, ex);
                }
            }
        }
        catch (OperationCanceledException)
        {
            Logger.LogDebug($"ImagePreviewQueue [{_cameraId}]: Consumer loop cancelled");
        }
        catch (Exception ex)
        {
            Logger.LogError($"ImagePreviewQueue [{_cameraId}]: Consumer loop error: {ex.Message}");
        }

        Logger.LogDebug($"ImagePreviewQueue [{_cameraId}]: Consumer loop stopped");
    }

    /// <summary>
    /// Dispose resources
    /// </summary>
    public void Dispose()
    {
        // Stop does nothing when the queue is not running, so Dispose can be called on a queue
        // that was never started.
        Stop();
        _cancellationTokenSource?.Dispose();
    }

    #endregion
}

/// <summary>
/// Result data from preview extraction
/// </summary>
internal class ImagePreviewResult
{
    public BitmapImage? Thumbnail { get; init; }
    public InSight.Project.ImageMetaData? MetaData { get; init; }
    public float ExposureDeviation { get; init; }
    public bool ExposureDeviationValid { get; init; }
}
