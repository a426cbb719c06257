/*
 * Runs a short series of captures in auto exposure mode, then puts back the camera's previous
 * exposure program and deletes the images it produced. Start writes KAutoExposureProgram to
 * property 1000u and keeps the replaced value, triggers the first capture and subscribes
 * OnImageReceived to the camera's image receiver thread. Each image tagged as auto exposure
 * triggers the next capture and rearms a one-shot timeout until the count runs out. Completion,
 * Cancel, a timeout or a failed trigger all go through Finish, which runs once per sequence,
 * restores the program and either finalizes at once or first drains captures still in flight.
 * FinalizeSequence, also run once, unsubscribes, resets the capture context and deletes the
 * collected files after a delay.
 */
using Caliburn.Micro;
using P1.CameraSdk;
using P1Infrastructure.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Array = System.Array;

namespace InSight.Camera.Services;

internal class AutoExposureService
{
    private readonly CameraProxy _cameraProxy;
    private Threads.CameraImageReceiverThread? _imageReceiverThread;
    /// <summary>
    /// Counts down from the requested image count as tagged images arrive; _totalImages keeps the
    /// start value for Progress events.
    /// </summary>
    private int _imagesRemaining;
    private int _totalImages;
    /// <summary>
    /// Holds the program value the camera had before Start replaced it, so Finish can write it
    /// back.
    /// </summary>
    private int _originalExposureProgram;
    private Timer? _timeoutTimer;
    private Timer? _drainTimer;
    /// <summary>
    /// Both flags are 0 while a sequence is active and 1 otherwise; Interlocked.Exchange on them
    /// lets Finish and FinalizeSequence run once even when the timer, image and caller threads
    /// race, and starting at 1 makes them no-ops before any Start.
    /// </summary>
    private int _finished = 1;
    private int _finalized = 1;
    /// <summary>
    /// Incremented per capture that started without an exception and decremented per tagged image
    /// received, so a positive value after an abort means images are still on their way.
    /// </summary>
    private int _pendingCaptures;
    private volatile bool _draining;
    /// <summary>
    /// Full paths of every tagged image received, deleted by FinalizeSequence.
    /// </summary>
    private List<string> _deleteQueue = new List<string>();
    private const int KAutoExposureProgram = 4;

    /// <summary>
    /// Serves both as the wait for each next image and as the drain wait after an abort.
    /// </summary>
    public TimeSpan ImageTimeout { get; set; } = TimeSpan.FromSeconds(3);

    public bool IsRunning { get; private set; }
    public string? CameraName => _cameraProxy.Name;

    public event Action<int, int>? Progress;
    public event Action? Completed;
    public event Action? Cancelled;
    public event Action<string>? Failed;

    public AutoExposureService(CameraProxy cameraProxy)
    {
        _cameraProxy = cameraProxy;
    }

    /// <summary>
    /// Returns false without any event if a sequence is running, and false with Failed for a lost
    /// connection, blocked capturing, an unsettable program or a failed first trigger.
    /// </summary>
    public bool Start(int imageCount = 5)
    {
        if (IsRunning)
        {
            return false;
        }

        if (_draining)
        {
            // Recover from drain state if a previous sequence did not notify in time.
            FinalizeSequence();
        }

        if (!_cameraProxy.Connected)
        {
            ReportFailure("Camera is not connected");
            return false;
        }

        if (_cameraProxy.IsCapturingBlocked)
        {
            ReportFailure("Capturing is blocked");
            return false;
        }

        // Set auto exposure
        int autoExposureValue = KAutoExposureProgram;
        // SetIntProperty swaps values: on success autoExposureValue holds what the camera had
        // before, which is why it is stored as the original at the next step.
        if (!SetIntProperty(1000u, ref autoExposureValue))
        {
            ReportFailure("Unable to set auto exposure mode");
            return false;
        }

        _originalExposureProgram = autoExposureValue;
        // Flags and counters are reset before the first trigger so that its increment leaves
        // _pendingCaptures at exactly 1.
        _finished = 0;
        _finalized = 0;
        _draining = false;
        _pendingCaptures = 0;
        _deleteQueue.Clear();

        // Trigger first capture
        if (!TriggerCapture())
        {
            // On trigger failure the previous program goes back and both flags return to 1,
            // leaving the service idle for a later Start.
            SetIntProperty(1000u, ref _originalExposureProgram);
            _finished = 1;
            _finalized = 1;
            ReportFailure("Unable to trigger capture");
            return false;
        }

        _imagesRemaining = imageCount;
        _totalImages = imageCount;
        _imageReceiverThread = _cameraProxy.ImageReceiverThread;

        IsRunning = true;
        // Tags the images this sequence produces; the remaining count excludes the capture just
        // triggered, so imageCount 5 gives 4.
        _imageReceiverThread.CurrentCaptureContext = new CaptureContext
        {
            IsAutoExposure = true,
            AutoExposureRemainingImages = imageCount - 1
        };
        _imageReceiverThread.Subscribe(OnImageReceived);

        Logger.LogDebug($"AutoExposureService: Started for {_cameraProxy.Name}, {imageCount} images");
        // The first capture counts as step 1, e.g. Progress(1, 5).
        Progress?.Invoke(1, _totalImages);
        RestartTimeout();

        return true;

    }

    /// <summary>
    /// Raises Cancelled only when this call wins Finish; if a timeout or the last image finished
    /// first, nothing is raised.
    /// </summary>
    public void Cancel()
    {
        if (!IsRunning)
        {
            return;
        }

        if (!Finish(aborted: true))
        {
            return;
        }

        Logger.LogDebug($"AutoExposureService: Cancelled for {_cameraProxy.Name}");
        Cancelled?.Invoke();
    }

    /// <summary>
    /// Runs on a timer thread once ImageTimeout passes without a new image; the message shows the
    /// timeout in seconds, e.g. "3 s".
    /// </summary>
    private void OnTimeout(object? state)
    {
        if (!IsRunning)
        {
            return;
        }

        if (!Finish(aborted: true))
        {
            return;
        }

        var message = $"No image received within {ImageTimeout.TotalSeconds:0.#} s";
        Logger.LogWarning($"AutoExposureService: Timed out for {_cameraProxy.Name}. {message}");
        Failed?.Invoke(message);
    }

    private void ReportFailure(string message)
    {
        Logger.LogWarning($"AutoExposureService: Failed for {_cameraProxy.Name}. {message}");
        Failed?.Invoke(message);
    }

    private void RestartTimeout()
    {
        // Created once with an infinite due time and rearmed as a one-shot by Change for each
        // image.
        _timeoutTimer ??= new Timer(OnTimeout, null, Timeout.Infinite, Timeout.Infinite);
        _timeoutTimer.Change((int)ImageTimeout.TotalMilliseconds, Timeout.Infinite);
    }

    private void StopTimeout()
    {
        _timeoutTimer?.Change(Timeout.Infinite, Timeout.Infinite);
    }

    /// <summary>
    /// Runs on the image receiver thread. Each tagged image is queued for deletion and lowers the
    /// pending count; while draining, the last one finalizes instead of driving the sequence. With
    /// 5 images, the first arrival leaves 4 remaining and reports Progress(2, 5); the fifth leaves
    /// 0 and completes.
    /// </summary>
    private void OnImageReceived(string folder, string fileName, CaptureContext captureContext)
    {
        if (!captureContext.IsAutoExposure)
        {
            return;
        }

        _deleteQueue.Add(Path.Combine(folder, fileName));
        if (Interlocked.Decrement(ref _pendingCaptures) <= 0 && _draining)
        {
            FinalizeSequence();
            return;
        }

        if (!IsRunning)
        {
            return;
        }

        StopTimeout();
        _imagesRemaining--;
        if (_imagesRemaining <= 0)
        {
            if (!Finish(aborted: false))
            {
                return;
            }

            Logger.LogDebug($"AutoExposureService: Completed for {_cameraProxy.Name}");
            Completed?.Invoke();
            return;
        }

        // Sets the remaining count on this image's context to the captures left after the one
        // about to be triggered.
        captureContext.AutoExposureRemainingImages = _imagesRemaining - 1;

        Progress?.Invoke(_totalImages - _imagesRemaining + 1, _totalImages);

        if (TriggerCapture())
        {
            RestartTimeout();
        }
        else
        {
            if (!Finish(aborted: true))
            {
                return;
            }

            Failed?.Invoke("Unable to trigger capture");
        }
    }

    /// <summary>
    /// Only the first caller across cancel, timeout and the image thread gets true; the others
    /// return false and skip their events. The restore result is ignored. Draining only applies to
    /// aborts with captures still pending, since a normal completion has already received every
    /// image.
    /// </summary>
    private bool Finish(bool aborted)
    {
        if (Interlocked.Exchange(ref _finished, 1) != 0)
        {
            return false;
        }

        StopTimeout();
        SetIntProperty(1000u, ref _originalExposureProgram);
        IsRunning = false;

        if (aborted && Volatile.Read(ref _pendingCaptures) > 0)
        {
            StartDraining();
        }
        else
        {
            FinalizeSequence();
        }

        return true;
    }

    /// <summary>
    /// Keeps tagging incoming images as auto exposure so late arrivals still pass the filter in
    /// OnImageReceived and land in the delete queue. If they do not all arrive, the drain timer
    /// finalizes after ImageTimeout.
    /// </summary>
    private void StartDraining()
    {
        _draining = true;
        if (_imageReceiverThread != null)
        {
            _imageReceiverThread.CurrentCaptureContext = new CaptureContext
            {
                IsAutoExposure = true,
                AutoExposureRemainingImages = 1
            };
        }

        Logger.LogDebug($"AutoExposureService: Draining {_pendingCaptures} in-flight image(s) for {_cameraProxy.Name}");

        _drainTimer ??= new Timer((_) => FinalizeSequence(), null, Timeout.Infinite, Timeout.Infinite);
        _drainTimer.Change((int)ImageTimeout.TotalMilliseconds, Timeout.Infinite);
    }

    /// <summary>
    /// Unsubscribes from the image thread, resets the capture context and deletes the temporary images.
    /// </summary>
    private void FinalizeSequence()
    {
        if (Interlocked.Exchange(ref _finalized, 1) != 0)
        {
            return;
        }

        _draining = false;
        _drainTimer?.Change(Timeout.Infinite, Timeout.Infinite);
        // Zeroes the counter so it starts clean for the next Start.
        Volatile.Write(ref _pendingCaptures, 0);

        if (_imageReceiverThread != null)
        {
            _imageReceiverThread.Unsubscribe(OnImageReceived);
            _imageReceiverThread.CurrentCaptureContext = CaptureContext.Default;
        }

        // The delayed task works on its own copy, so clearing the queue or a new sequence adding
        // to it does not affect the files being deleted.
        var files = new List<string>(_deleteQueue);
        _deleteQueue.Clear();
        // Files are deleted after 5000 ms; missing files are skipped and delete errors are only
        // logged.
        Task.Delay(5000).ContinueWith(_ =>
        {
            foreach (var tempFile in files)
            {
                if (File.Exists(tempFile))
                {
                    try
                    {
                        File.Delete(tempFile);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"AutoExposureService: Unable to delete temporary IIQ file {tempFile}. Exception: {ex.Message}");
                    }
                }
            }
        });
    }

    /// <summary>
    /// A capture is counted as pending only when StartCapture returns without throwing.
    /// </summary>
    private bool TriggerCapture()
    {
        try
        {
            _cameraProxy.StartCapture(Guid.Empty);
            Interlocked.Increment(ref _pendingCaptures);
            return true;
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"AutoExposureService: Unable to trigger capture. Exception: {ex.Message}");
            return false;
        }
    }

    /// <summary>
    /// Writes value and hands back the previous one through the same ref. If the property had no
    /// integer value, value keeps what was written. On a missing camera, a missing property or any
    /// exception it returns false and value is unchanged.
    /// </summary>
    private bool SetIntProperty(uint propertyId, ref int value)
    {
        try
        {
            if (_cameraProxy.Camera == null)
            {
                return false;
            }

            var property = _cameraProxy.Camera.Property(propertyId);
            if (property == null)
            {
                return false;
            }

            var previous = value;
            if (property.IntValue.HasValue)
            {
                previous = (int)property.IntValue.Value;
            }

            property.IntValue = value;
            _cameraProxy.Camera.SetProperty(propertyId, property);
            value = previous;
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }
}
