/*
 * Receives finished images from a camera SDK listener on a dedicated STA thread, copies each
 * image's bytes and queues them in a bounded channel that holds 20 entries, from which an async
 * writer task saves them as files in the image folder. After each successful write, Signal passes
 * the file on to the preview queue, the CaptureManager, the proxy's event and any subscriber
 * delegates, which run through the dispatcher captured at construction. CaptureMetrics counts
 * received, saved and failed images, queue depth, save times and trigger latency with Interlocked
 * operations, so the receiver thread and the writer task can update it at the same time. Start
 * needs an open camera. Stop clears the running flag, wakes the listener, waits up to five seconds
 * for the writer and then cancels it. Each pending write carries a capture context: the one
 * current when the transfer began is preferred over the one current when the image arrived.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using InSight.Camera.Alarms;
using InSight.CaptureManagement;
using P1.CameraSdk;
using P1Infrastructure.Logging;

namespace InSight.Camera.Threads;

/// <summary>
/// Thread-safe counters for one receiver; every field is a long changed only through Interlocked,
/// so the receiver thread, the writer task and readers of the properties never see torn 64-bit
/// values, even in a 32-bit process.
/// </summary>
public class CaptureMetrics
{
    private long _imagesReceived;
    private long _imagesSaved;
    private long _saveFails;
    private long _peakQueueDepth;
    
    private long _maxSaveTimeMs;
    private long _totalSaveTimeMs;
    
    private long _manualTriggerCount;
    private long _intervalTriggerCount;
    /// <summary>
    /// Environment.TickCount64 value of the most recent manual or interval trigger; 0 means no
    /// trigger since construction or the last Reset, which CalculateAndRecordTriggerLatency treats
    /// as nothing to measure.
    /// </summary>
    private long _lastTriggerTimestampMs;

    private long _maxTriggerLatencyMs;
    private long _totalTriggerLatencyMs;
    /// <summary>
    /// Number of latency samples added to _totalTriggerLatencyMs; it is the divisor for
    /// AverageTriggerLatencyMs.
    /// </summary>
    private long _triggerLatencyMeasurements;

    public long ImagesReceived => Interlocked.Read(ref _imagesReceived);
    public long ImagesSaved => Interlocked.Read(ref _imagesSaved);
    public long SaveFailures => Interlocked.Read(ref _saveFails);
    public long PeakQueueDepth => Interlocked.Read(ref _peakQueueDepth);
    public long MaxSaveTimeMs => Interlocked.Read(ref _maxSaveTimeMs);
    public long TotalSaveTimeMs => Interlocked.Read(ref _totalSaveTimeMs);
    public long ManualTriggerCount => Interlocked.Read(ref _manualTriggerCount);
    public long IntervalTriggerCount => Interlocked.Read(ref _intervalTriggerCount);
    public long MaxTriggerLatencyMs => Interlocked.Read(ref _maxTriggerLatencyMs);
    public long TotalTriggerLatencyMs => Interlocked.Read(ref _totalTriggerLatencyMs);
    
    /// <summary>
    /// Mean of successful saves only; for example, 3 saves totalling 450 ms give 150. With no saves
    /// it returns 0 instead of dividing by zero.
    /// </summary>
    public double AverageSaveTimeMs 
    {
        get
        {
            long saved = ImagesSaved;
            return saved == 0 ? 0 : (double)TotalSaveTimeMs / saved;
        }
    }

    /// <summary>
    /// Mean latency over the recorded samples, or 0 when none were recorded.
    /// </summary>
    public double AverageTriggerLatencyMs 
    {
        get
        {
            long measurements = Interlocked.Read(ref _triggerLatencyMeasurements);
            return measurements == 0 ? 0 : (double)TotalTriggerLatencyMs / measurements;
        }
    }

    internal void RecordImageReceived() => Interlocked.Increment(ref _imagesReceived);
    
    /// <summary>
    /// Adds one saved image and its duration to the totals, then raises the peak save time if this
    /// save was slower.
    /// </summary>
    internal void RecordImageSaved(long saveTimeMs)
    {
        Interlocked.Increment(ref _imagesSaved);
        Interlocked.Add(ref _totalSaveTimeMs, saveTimeMs);
        
        // Update peak save time atomically
        long currentMax;
        // Compare-and-swap loop: it stops as soon as the stored maximum is already at least
        // saveTimeMs; otherwise it retries until its swap succeeds or another thread has stored a
        // larger value.
        do
        {
            currentMax = Interlocked.Read(ref _maxSaveTimeMs);
            if (saveTimeMs <= currentMax) break;
        } while (Interlocked.CompareExchange(ref _maxSaveTimeMs, saveTimeMs, currentMax) != currentMax);
    }

    internal void RecordSaveFailed() => Interlocked.Increment(ref _saveFails);

    /// <summary>
    /// Makes a single compare-exchange attempt; if the peak changes between the read and the
    /// exchange, this depth is not stored.
    /// </summary>
    internal void UpdateQueueDepth(long depth)
    {
        long currentPeak = Interlocked.Read(ref _peakQueueDepth);
        if (depth > currentPeak)
        {
            Interlocked.CompareExchange(ref _peakQueueDepth, depth, currentPeak);
        }
    }

    /// <summary>
    /// Manual and interval triggers share one timestamp, so latency is always measured from
    /// whichever trigger came last.
    /// </summary>
    internal void RecordManualTrigger()
    {
        Interlocked.Increment(ref _manualTriggerCount);
        Interlocked.Exchange(ref _lastTriggerTimestampMs, Environment.TickCount64);
    }

    internal void RecordIntervalTrigger()
    {
        Interlocked.Increment(ref _intervalTriggerCount);
        Interlocked.Exchange(ref _lastTriggerTimestampMs, Environment.TickCount64);
    }

    /// <summary>
    /// Latency is the time from the last trigger to now; for example, a trigger stamped at 10,000
    /// ms and a call at 10,250 ms record and return 250. It returns 0 without recording anything
    /// when no trigger has been stamped or the difference is negative.
    /// </summary>
    internal long CalculateAndRecordTriggerLatency()
    {
        long lastTriggerTs = Interlocked.Read(ref _lastTriggerTimestampMs);
        if (lastTriggerTs == 0) return 0;

        long currentTs = Environment.TickCount64;
        long latency = currentTs - lastTriggerTs;
        if (latency < 0) return 0;

        RecordTriggerLatency(latency);
        return Math.Max(0, latency);
    }

    /// <summary>
    /// Negative samples are ignored. Valid ones are added to the total and the sample count, and
    /// they raise the maximum with the same compare-and-swap loop as RecordImageSaved.
    /// </summary>
    internal void RecordTriggerLatency(long latencyMs)
    {
        if (latencyMs < 0) return;
        
        Interlocked.Add(ref _totalTriggerLatencyMs, latencyMs);
        Interlocked.Increment(ref _triggerLatencyMeasurements);
        
        long currentMax;
        do
        {
            currentMax = Interlocked.Read(ref _maxTriggerLatencyMs);
            if (latencyMs <= currentMax) break;
        } while (Interlocked.CompareExchange(ref _maxTriggerLatencyMs, latencyMs, currentMax) != currentMax);
    }

    /// <summary>
    /// Each field is cleared by its own exchange, not as one atomic step, so a reader during a
    /// reset can see some values already zeroed and others not; clearing the trigger timestamp also
    /// stops latency measurement until the next trigger.
    /// </summary>
    internal void Reset()
    {
        Interlocked.Exchange(ref _imagesReceived, 0);
        Interlocked.Exchange(ref _imagesSaved, 0);
        Interlocked.Exchange(ref _saveFails, 0);
        Interlocked.Exchange(ref _peakQueueDepth, 0);
        Interlocked.Exchange(ref _maxSaveTimeMs, 0);
        Interlocked.Exchange(ref _totalSaveTimeMs, 0);
        Interlocked.Exchange(ref _manualTriggerCount, 0);
        Interlocked.Exchange(ref _intervalTriggerCount, 0);
        Interlocked.Exchange(ref _lastTriggerTimestampMs, 0);
        Interlocked.Exchange(ref _maxTriggerLatencyMs, 0);
        Interlocked.Exchange(ref _totalTriggerLatencyMs, 0);
        Interlocked.Exchange(ref _triggerLatencyMeasurements, 0);
    }
}

    /// <summary>
    /// Represents a pending image write operation with metadata.
    /// </summary>
    internal class PendingImageWrite
    {
        /// <summary>
        /// Final file name after collision renaming, which can differ from the camera's original
        /// name.
        /// </summary>
        public string FileName { get; set; }
        public string FullPath { get; set; }
        /// <summary>
        /// Array built from the image data before queuing; the writer task writes exactly these
        /// bytes.
        /// </summary>
        public byte[] Data { get; set; }
        /// <summary>
        /// The writer loop disposes this in its finally block after the write attempt, whether the
        /// write succeeded or failed.
        /// </summary>
        public IFullImage SourceImage { get; set; } // Keep reference to dispose after write
        /// <summary>
        /// May be null; the writer loop uses CaptureContext.Default in that case.
        /// </summary>
        public CaptureContext CaptureContext { get; set; }
    }

    /// <summary>
    /// Download DLL images
    /// </summary>
    public class CameraImageReceiverThread
    {
        private string _name;
        private P1.CameraSdk.Camera _camera;
        private Listener _listener;
        /// <summary>
        /// Plain field shared between the caller of Start and Stop and the receiver thread; the
        /// receive loop polls it to decide when to exit.
        /// </summary>
        private bool _isRunning;
        private Thread _thread;

        private CameraProxy _cameraProxy;

        private Dispatcher _dispatcher;
        private DispatcherPriority _priority;

        /// <summary>
        /// Replaced by a new channel on each Start, because ThreadMain completes the previous one
        /// when its loop ends.
        /// </summary>
        private Channel<PendingImageWrite> _imageWriteChannel;
        private Task _writerTask;
        /// <summary>
        /// Also recreated on each Start; a token cancelled by Stop or by the end of ThreadMain
        /// would otherwise end the next writer task at once.
        /// </summary>
        private CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();

        private CaptureMetrics _metrics;

        /// <summary>
        /// Used until SetImageFolder is given a folder that exists.
        /// </summary>
        private string _imageFolder = @"D:\Images";

        /// <summary>
        /// Guarded by _lock for Subscribe, Unsubscribe and the iteration in Signal.
        /// </summary>
        private List<ImageReceived> _delegateList = new List<ImageReceived>();
        /// <summary>
        /// Ownership tracking is off, so the lock is not reentrant: code holding it must not call
        /// Subscribe, Unsubscribe, SetImageFolder or Signal again before it is released.
        /// </summary>
        protected SpinLock _lock = new SpinLock(false);

        /// <summary>
        /// Empty until Start supplies an id; while empty, Signal does not notify the
        /// CaptureManager.
        /// </summary>
        private string _cameraId = "";

        private CaptureManager _captureManager;

        /// <summary>
        /// Set by other code and read by the receiver thread for each transfer and image; when it
        /// is a hardware trigger test, images are signalled but never written.
        /// </summary>
        public CaptureContext CurrentCaptureContext { get; set; } = CaptureContext.Default;
        /// <summary>
        /// Context saved at ImageTransferBegin; the next queued image uses it and then clears it.
        /// </summary>
        private CaptureContext _transferCaptureContext = null;

        // Configuration for error handling
        private int _maxFailuresBeforeAlert = 1; // Alert on first failure

        /// <summary>
        /// Constructor for <see cref="CameraImageReceiverThread"/>.
        /// </summary>
        /// <param name="name">Name for this thread and any messages from this class.</param>
        public CameraImageReceiverThread(string name, CameraProxy cameraProxy, CaptureManager captureManager)
        {
            // The dispatcher of the constructing thread is kept, so subscriber callbacks and user
            // messages posted through BeginInvoke run on that thread.
            _name = name ?? "ImageReceiverThread";
            _cameraProxy = cameraProxy;
            _captureManager = captureManager;
            _dispatcher = Dispatcher.CurrentDispatcher;
            _priority = DispatcherPriority.Normal;

            // With no delegate assigned, ShowUserMessage falls back to a MessageBox.
            UserMessageDelegate = null;
            _metrics = new CaptureMetrics();

            // Create bounded channel for image write operations
            _imageWriteChannel = Channel.CreateBounded<PendingImageWrite>(new BoundedChannelOptions(20)
            {
                FullMode = BoundedChannelFullMode.Wait
            });
        }
        /// <summary>
        /// (Un)subscribe for notifications of saved images.
        /// </summary>
        /// <param name="subscriber"></param>
        public void Subscribe(ImageReceived subscriber) { bool locked = false; _lock.Enter(ref locked); _delegateList.Add(subscriber); _lock.Exit(false); }
        /// <summary>
        /// List.Remove removes only the first match, so a delegate subscribed twice must be
        /// unsubscribed twice.
        /// </summary>
        public void Unsubscribe(ImageReceived subscriber) { bool locked = false; _lock.Enter(ref locked); _delegateList.Remove(subscriber); _lock.Exit(false); }
        /// <summary>
        /// Set folder to save image files. Image will only be saved if folder is valid.
        /// </summary>
        /// <param name="folder"></param>
        /// <returns></returns>
        public bool SetImageFolder(string folder)
        {
            bool valid = false;
            bool locked = false;
            _lock.Enter(ref locked);
            // Directory.Exists is false for null, empty or missing paths; the previous folder then
            // stays in place and false is returned.
            if (Directory.Exists(folder))
            {
                _imageFolder = folder;
                valid = true;
            }
            _lock.Exit(false);
            return valid;
        }
        /// <summary>
        /// Delegates sender to application via Dispatcher.
        /// </summary>
        /// <param name="folder">Folder where image file is located</param>
        /// <param name="fileName">Name of image file</param>
        private void Signal(string folder, string fileName, CaptureContext captureContext)
        {
            // Called by the writer task after each saved file, and by the receiver thread for
            // hardware trigger test images that are never written. The spin lock is held for all
            // notifications, so the subscriber list cannot change during iteration, and the
            // preview queue and CaptureManager calls also run under the lock.
            bool locked = false;
            _lock.Enter(ref locked);
            try
            {
                // Extract preview for this image in background
                string fullPath = Path.Combine(folder, fileName);
                // Preview extraction gets the full path; it is skipped when there is no proxy or
                // no queue.
                if (_cameraProxy?.ImagePreviewQueue != null)
                {
                    _cameraProxy.ImagePreviewQueue.Enqueue(fullPath, captureContext);                    
                    Logger.LogDebug($"CameraImageReceiverThread: Queued preview extraction for {fileName}");
                }

                // Notify CaptureManager for triggered/live imaging completion signaling
                if (_captureManager != null && !string.IsNullOrEmpty(_cameraId))
                {
                    try
                    {
                        // Only the sequence id and test flag come from the capture context; no
                        // image object or sequence number is passed, and the time is the moment of
                        // signalling.
                        var args = new CaptureImageReceivedEventArgs
                        {
                            CameraId = _cameraId,
                            Image = null,
                            SequenceNumber = 0,
                            CaptureTime = DateTime.UtcNow,
                            CaptureSequenceId = captureContext.CaptureSequenceId,
                            IsHwTriggerTest = captureContext.IsHwTriggerTest
                        };
                        _captureManager.NotifyImageReceived(args);
                        Logger.LogDebug($"CameraImageReceiverThread: Notified CaptureManager of image from {_cameraId}");
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"Error notifying CaptureManager in ImageReceiverThread: {ex.Message}");
                    }
                }

                // Fire ImageReceivedEvent for external subscribers
                if (_cameraProxy != null)
                {
                    try
                    {
                        // Its own try block means a failing proxy event cannot stop the subscriber
                        // notifications below.
                        _cameraProxy.NotifyImageReceived(fileName);
                        Logger.LogDebug($"CameraImageReceiverThread: Fired ImageReceivedEvent for {fileName}");
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"Error firing ImageReceivedEvent in ImageReceiverThread: {ex.Message}");
                    }
                }

                // Each subscriber is posted asynchronously at Normal priority, so exceptions
                // thrown by subscribers surface on the dispatcher thread, not here.
                foreach (ImageReceived subscriber in _delegateList)
                {
                    var localCaptureContext = captureContext; // Capture context for the closure
                    _dispatcher.BeginInvoke(_priority, () => subscriber(folder, fileName, localCaptureContext));
                }
            }
            finally
            {
                _lock.Exit(false);
            }
        }
        /// <summary>
        /// Starts a separate thread for downloading events, including image events.
        /// Image events create <see cref="FullImage"/> instances that are downloaded to 
        /// the folder set by <see cref="SetImageFolder(string)"/>
        /// Image saved events are Dispatched to application if any delegate has been added.
        /// </summary>
        /// <param name="camera">Camera assigned to this thread.</param>
        /// <param name="folder">Folder where downloaded images are saved.</param>
        /// <returns></returns>
        public bool Start(P1.CameraSdk.Camera camera, string folder, string cameraId = "")
        {
            // A null camera fails before any state changes.
            if (camera == null)
            {
                Logger.LogInformation($"{_name}: Camera== null");
                return false;
            }
            // A second Start while running returns true and ignores the new camera, folder and id.
            if (_isRunning) return true;

            // These are assigned before the open check, so a failed start on a closed camera still
            // replaces the stored camera and id.
            _camera = camera;
            _cameraId = cameraId;

            if (!_camera.IsOpen())
            {
                Logger.LogInformation($"{_name}: Start(): Camera not open");
                return false;
            }

            // The result is ignored; an invalid folder leaves the previous one in use, and
            // ThreadMain's per-image checks then decide whether saving is possible.
            SetImageFolder(folder);

            // Create new channel for this startup cycle
            _imageWriteChannel = Channel.CreateBounded<PendingImageWrite>(new BoundedChannelOptions(20)
            {
                FullMode = BoundedChannelFullMode.Wait // Wait for space rather than drop
            });

            // A new token goes with the new channel; the old token may already be cancelled from
            // the last cycle.
            _cancellationTokenSource = new CancellationTokenSource();

            _thread = new Thread(ThreadMain);
            _thread.Name = _name;
            // STA apartment, raised priority, and a background thread, which does not keep the
            // process alive on exit.
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Priority = ThreadPriority.AboveNormal;
            _thread.IsBackground = true;
            // Set before the thread starts, so the first check in the receive loop sees true.
            _isRunning = true;
            _thread.Start();

            return true;
        }
        /// <summary>
        /// Requests to shut down the thread. It will shut down asynchronously.
        /// </summary>
        public void Stop()
        {
            // Repeated calls after the first do nothing.
            if (!_isRunning) return;
            _isRunning = false; // Signal thread to stop

            // Wake up the listener if it's waiting (so it can check _isRunning and exit)
            try
            {
                // The listener is null if the thread has not reached its setup yet; waking is
                // skipped for a closed camera.
                if (_listener != null && _camera.IsOpen())
                {
                    _listener.WakeUpWaitingThread();
                }
            }
            catch (SdkException ex)
            {
                HandleException(ex, "Stop()");
            }

            // Wait for writer task to complete (with timeout)
            try
            {
                // Wait returns false on timeout without throwing; the writer normally ends once
                // ThreadMain completes the channel and the writer has drained it.
                _writerTask?.Wait(TimeSpan.FromSeconds(5));
            }
            catch (AggregateException ex)
            {
                Logger.LogWarning($"Image writer task did not complete cleanly: {ex.InnerException?.Message}");
            }

            // Signal writer task to stop if it is still running
            _cancellationTokenSource?.Cancel();
        }
        /// <summary>
        /// Method that loops while receiving and helping with downloading images. 
        /// It contains all the downloading logic.
        /// It also contains any exception handling logic.
        /// </summary>
        private void ThreadMain()
        {
            // Runs on the thread created by Start: it subscribes to full images, listens for
            // image, preview and transfer events, starts the writer task, and loops until
            // _isRunning is cleared.
            Logger.LogInformation("ImageReceiverThread started");
            {
                try
                {
                    _camera.Subscriptions.FullImages.Subscribe();
                    // The listener is created for CameraImageReady and then enabled for preview,
                    // transfer-begin and transfer-progress events on the same camera.
                    _listener = new Listener(_camera, EventType.CameraImageReady);
                    _listener.EnableNotification(_camera, EventType.CameraPreviewReady);
                    _listener.EnableNotification(_camera, EventType.ImageTransferBegin);
                    _listener.EnableNotification(_camera, EventType.ImageTransferProgress);

                    // Start image writer task
                    _writerTask = Task.Run(() => ImageWriterLoop(_cancellationTokenSource.Token));

                    while (_isRunning)
                    {
                        // Stop calls WakeUpWaitingThread on this listener so the loop can re-check
                        // _isRunning.
                        INotificationEvent camEvent = _listener.WaitForNotification(0);
                        if (camEvent != null)
                        {
                            if (camEvent.Type == EventType.CameraImageReady)
                            {
                                IFullImage image = camEvent.FullImage;
                                if (image != null)
                                {
                                    Logger.LogInformation(_name + ": Image {0} received", image.FileName);

                                    // Counted before any check, so ImagesReceived includes
                                    // blocked, rejected and test images.
                                    _metrics.RecordImageReceived();

                                    try
                                    {
                                        bool goodtogo = true;
                                        string reasonbad = "";
                                        // When blocked, the image is rejected with this reason
                                        // unless it is a hardware trigger test, which is handled
                                        // first.
                                        string blockReason = IsCapturingBlocked ? "Cameras cannot share same image folder" : "";                                       
                                        if(IsCapturingBlocked)
                                        {
                                            reasonbad = blockReason;
                                            goodtogo = false;
                                        }

                                        // Test images are only signalled with the current folder
                                        // and context; no file is written. They are disposed here
                                        // because continue skips the event disposal at the end of
                                        // the loop.
                                        if (CurrentCaptureContext.IsHwTriggerTest)
                                        {
                                            Signal(_imageFolder, image.FileName, CurrentCaptureContext);
                                            image.Dispose();
                                            camEvent.Dispose();
                                            continue;
                                        }

                                        // Both folder checks run, so the reason left is the last
                                        // failing one: an empty folder also fails Directory.Exists
                                        // and is reported as not existing.
                                        if (string.IsNullOrEmpty(_imageFolder))
                                        {
                                            reasonbad = "No image folder defined";
                                            goodtogo = false;
                                        }

                                        if (!Directory.Exists(_imageFolder))
                                        {
                                            reasonbad = "Image folder does not exist";
                                            goodtogo = false;
                                        }

                                        if (goodtogo)
                                        {
                                            // Renaming only checks files already on disk: if A.jpg
                                            // exists it tries A_1.jpg, then A_2.jpg, and so on
                                            // until one is free.
                                            string fileName = image.FileName;
                                            string filePath = Path.Combine(_imageFolder, fileName);

                                            int counter = 1;
                                            while (File.Exists(filePath))
                                            {
                                                fileName = Path.GetFileNameWithoutExtension(image.FileName) + "_" + counter + Path.GetExtension(image.FileName);
                                                filePath = Path.Combine(_imageFolder, fileName);
                                                counter++;
                                            }

                                            if (fileName != image.FileName)
                                            {
                                                Logger.LogWarning("File is saved under a different name: " + image.FileName + " > " + fileName);
                                            }

                                            // Create pending write operation with metadata
                                            byte[] buffData = image.Data.ToArray();
                                            // The SDK image stays referenced so the writer can
                                            // dispose it after writing.
                                            var pendingWrite = new PendingImageWrite
                                            {
                                                FileName = fileName,
                                                FullPath = filePath,
                                                Data = buffData,
                                                SourceImage = image, // Keep reference to dispose after queuing
                                                CaptureContext = _transferCaptureContext ?? CurrentCaptureContext
                                            };

                                            // Cleared so the next image without its own
                                            // transfer-begin event falls back to
                                            // CurrentCaptureContext.
                                            _transferCaptureContext = null;


                                            // Queue the write operation non-blocking
                                            if (!_imageWriteChannel.Writer.TryWrite(pendingWrite))
                                            {
                                                // Channel is full, wait asynchronously
                                                string capturedFileName = image.FileName; // Capture for lambda
                                                // When the channel is full, a pool task awaits space
                                                // instead, so the receiver thread keeps handling
                                                // events.
                                                _ = Task.Run(async () =>
                                                {
                                                    try
                                                    {
                                                        // The wait ends early if the token is cancelled,
                                                        // which happens when Stop or the end of ThreadMain
                                                        // cancels it.
                                                        await _imageWriteChannel.Writer.WriteAsync(pendingWrite, _cancellationTokenSource.Token);
                                                    }
                                                    catch (OperationCanceledException)
                                                    {
                                                        // A cancelled enqueue counts as a save failure.
                                                        Logger.LogInformation($"Image {capturedFileName} queuing cancelled due to cancellation");
                                                        _metrics.RecordSaveFailed();
                                                    }
                                                    catch (ChannelClosedException)
                                                    {
                                                        string message = $"Image {capturedFileName}: channel closed during queuing";
                                                        Logger.LogWarning(message);
                                                        // Raises the same ImageNotSaved alarm as a rejected
                                                        // image.
                                                        _cameraProxy.AlarmList.AddAlarm(AlarmId.ImageNotSaved, false, $"Unable to save imageFile: {message}");
                                                        _metrics.RecordSaveFailed();
                                                    }
                                                });
                                            }

                                            // Update peak queue depth metric
                                            _metrics.UpdateQueueDepth(_imageWriteChannel.Reader.Count);
                                        }
                                        else
                                        {
                                            // Rejected images are logged, raise an alarm, count as
                                            // failures and are disposed at once, since they never
                                            // reach the writer.
                                            Logger.LogWarning(reasonbad);
                                            _cameraProxy.AlarmList.AddAlarm(AlarmId.ImageNotSaved, false, $"Unable to save imageFile: {reasonbad}");
                                            _metrics.RecordSaveFailed();
                                            image.Dispose();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Any exception while checking or queuing is treated as a
                                        // lost image and disposes it.
                                        string message = "Unable to queue image file " + image.FileName + ". Exception: " + ex.Message;
                                        Logger.LogWarning(message);
                                        _cameraProxy.AlarmList.AddAlarm(AlarmId.ImageNotSaved, false, message);
                                        _metrics.RecordSaveFailed();
                                        image.Dispose();
                                    }
                                }
                            }
                            else if (camEvent.Type == EventType.CameraPreviewReady)
                            {
                                // Preview and progress events are only logged.
                                Logger.LogDebug("Preview received");
                            }
                            else if (camEvent.Type == EventType.ImageTransferBegin)
                            {
                                Logger.LogDebug("Transfer started");
                                // Keeps the context current when the transfer starts, so a context
                                // change during a long transfer does not relabel the image.
                                _transferCaptureContext = CurrentCaptureContext;
                            }
                            else if (camEvent.Type == EventType.ImageTransferProgress)
                            {
                                Logger.LogDebug($"Progress {camEvent.TransferProgressPercent}%");
                            }
                            // Disposes every non-test event once it is handled, including image
                            // events whose image went to the writer.
                            camEvent.Dispose();
                        }
                    }

                    // Complete the channel to signal no more pending writes
                    try
                    {
                        // Completing the writer lets ReadAllAsync in the writer loop finish after
                        // draining what is queued.
                        if (_imageWriteChannel != null)
                            _imageWriteChannel.Writer.Complete();
                    }
                    catch (ChannelClosedException)
                    {
                        Logger.LogInformation("Channel was already closed");
                    }
                    catch (ObjectDisposedException)
                    {
                        Logger.LogInformation("Channel was already disposed");
                    }

                    // Wait for writer task to finish
                    if (_writerTask != null)
                        _writerTask.Wait(TimeSpan.FromSeconds(5));

                    // Clean exit path; the finally block still cancels the writer token.
                    Logger.LogInformation($"{_name}: Thread stopped");
                    return;
                }
                catch (SdkException ex)
                {
                    // An OperationCanceled SDK error after Stop is a normal shutdown and is not
                    // reported.
                    if (ex != null && ex.ErrorCode == ErrorCode.OperationCanceled && !_isRunning)
                        return;
                    // Other SDK errors are shown to the user, and the thread then ends.
                    HandleException(ex, "Thread");
                }
                catch (Exception ex)
                {
                    // Non-SDK exceptions are only logged before the thread ends.
                    Logger.LogWarning($"CameraImageReceiverThread terminated with an exception: {ex.Message}");
                    return;
                }
                finally
                {
                    // Signal writer task to stop
                    _cancellationTokenSource?.Cancel();
                }
            }
        }

        /// <summary>
        /// Async background loop that writes queued images to disk.
        /// Implements circuit breaker to alert operator on repeated failures.
        /// </summary>
        private async Task ImageWriterLoop(CancellationToken cancellationToken)
        {
            // Consumes the channel captured at loop start, writes each entry to its full path,
            // updates the metrics, signals the application and disposes the source image.
            Logger.LogInformation($"{_name}: Image writer loop started");

            // Reset by each success and by each alert.
            int consecutiveFailures = 0;
            
            try
            {
                // The enumeration ends when the channel is completed and empty, or throws
                // OperationCanceledException when the token is cancelled.
                await foreach (var pendingWrite in _imageWriteChannel.Reader.ReadAllAsync(cancellationToken))
                {
                    try
                    {
                        // Times only the file open and write, not the signalling that follows.
                        var timer = System.Diagnostics.Stopwatch.StartNew();

                        // Write file asynchronously
                        using (var fileStream = new FileStream(pendingWrite.FullPath, FileMode.Create, FileAccess.Write, FileShare.None, bufferSize: 65536, useAsync: true))
                        {
                            // FileMode.Create replaces any file that has appeared at this path
                            // since the name was chosen.
                            await fileStream.WriteAsync(pendingWrite.Data, 0, pendingWrite.Data.Length, cancellationToken);
                        }

                        timer.Stop();

                        // Record metric
                        _metrics.RecordImageSaved(timer.ElapsedMilliseconds);

                        // Signal application
                        Signal(_imageFolder, pendingWrite.FileName, pendingWrite.CaptureContext ?? CaptureContext.Default);

                        // Reset failure counter on success
                        consecutiveFailures = 0;

                        // The file name and elapsed time fill the {0} and {1} placeholders of the
                        // log template.
                        Logger.LogInformation(_name + ": Image {0} saved in {1}ms", pendingWrite.FileName, timer.ElapsedMilliseconds);
                    }
                    catch (OperationCanceledException)
                    {
                        // Expected during cancellation - finally block disposes
                        Logger.LogInformation($"{_name}: Image writer cancelled");
                        // Stops reading further entries; the finally block below still disposes
                        // the current image.
                        break; // Exit outer try, finally block runs
                    }
                    catch (Exception ex)
                    {
                        // Any write error counts as a failure, and the loop moves on to the next
                        // entry.
                        consecutiveFailures++;
                        _metrics.RecordSaveFailed();

                        Logger.LogWarning($"Unable to save image {pendingWrite.FileName}. Exception: {ex.Message}");

                        // Alert on repeated failures (circuit breaker)
                        if (consecutiveFailures >= _maxFailuresBeforeAlert)
                        {
                            // With a threshold of 1, every failure alerts and names the file;
                            // larger thresholds report the run length instead.
                            string message = (_maxFailuresBeforeAlert > 1) ? 
                                $"Failed to save {consecutiveFailures} images in a row. Check disk health, space and permissions."
                                : $"Failed to save image {pendingWrite.FileName}. Check disk health, space and permissions.";

                            Logger.LogWarning(message);

                            // Send user-visible alert via message box
                            ShowUserMessage(_name, message);

                            // Reset counter after alert to avoid spam
                            consecutiveFailures = 0;
                        }
                    }
                    finally
                    {
                        // ALWAYS dispose, guaranteed
                        pendingWrite.SourceImage?.Dispose();
                    }
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation that escapes the per-item handler ends the loop quietly.
                Logger.LogInformation($"{_name}: Image writer loop cancelled");
            }
            catch (Exception ex)
            {
                // Unexpected errors end the loop and are reported to the user through
                // HandleException.
                Logger.LogError($"Unexpected error in image writer loop: {ex.Message}");
                HandleException(ex, "ImageWriterLoop");
            }

            Logger.LogInformation($"{_name}: Image writer loop stopped");
        }

        /// <summary>
        /// Display message in message box.
        /// </summary>
        /// <param name="title">Title for message box</param>
        /// <param name="message">Message for message box</param>
        /// <param name="args">Arguments to message</param>
        protected virtual void ShowUserMessage(string title, string message, params object[] args)
        {
            // The message is formatted with args, so any literal braces in it must be escaped; the
            // delegate gets the unformatted message plus args and a title prefixed with the thread
            // name.
            string messageId = string.Format(message, args);
            Logger.LogInformation($"{_name}: {messageId}");
            // The delegate is posted to the dispatcher asynchronously, but the MessageBox fallback
            // shows a modal box on the calling thread.
            if (UserMessageDelegate != null)
                _dispatcher.BeginInvoke(_priority, () => UserMessageDelegate(_name + ":" + title, message, args));
            else
                MessageBox.Show(messageId, _name + ": " + title, MessageBoxButton.OK, MessageBoxImage.Warning);
        }
        /// <summary>
        /// Delegates messages related to exceptions via <see cref="ShowUserMessage(string, string, object[])"/>
        /// </summary>
        /// <param name="exception">Exception being handled</param>
        /// <param name="title"></param>
        protected void HandleException(Exception exception, string title)
        {
            // SDK exceptions show the SDK error code and message; any other exception shows its
            // full ToString text and its message.
            SdkException sdkException = exception as SdkException;
            if (sdkException != null)
                ShowUserMessage(_name + ": " + title, "CameraSDKException: {0}\nMessage: {1}", sdkException.ErrorCode, sdkException.ErrorMessage);
            else
                ShowUserMessage(_name + ": " + title, "Exception {0}\nMessage: {1}", exception.ToString(), exception.Message);
        }
        /// <summary>
        /// Write-only from outside; when null, messages use the MessageBox fallback.
        /// </summary>
        public UserMessage UserMessageDelegate { private get; set; }

        /// <summary>
        /// Live object updated by the receiver and writer; the values are not a snapshot.
        /// </summary>
        public CaptureMetrics Metrics => _metrics;

        /// <summary>
        /// Read once per received image; when true, non-test images are rejected with an alarm.
        /// </summary>
        public bool IsCapturingBlocked { get; set; } = false;

        /// <summary>
        /// Notification that an image file has been saved.
        /// </summary>
        /// <param name="folder">Folder where image file is located</param>
        /// <param name="fileName">Name of image file</param>
        /// <param name="captureContext">Context of the capture</param>
        public delegate void ImageReceived(string folder, string fileName, CaptureContext captureContext);
        /// <summary>
        /// Receives the title, the unformatted message and its format arguments.
        /// </summary>
        public delegate void UserMessage(string title, string message, params object[] args);
    }
