using P1Infrastructure.Logging;
using P1WindowsFoundation.UiProgressBar;
using System;
using System.Collections.Generic;
using System.Linq;
using InSight.UiMain.UiProgressBar;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Runs auto-exposure on several cameras at once, showing one progress bar for the
    /// whole batch. With up to four cameras the progress text has one line per camera;
    /// with more cameras it collapses to an aggregated count so the dialog stays usable.
    /// The batch reports completion once — with every failure message gathered — when
    /// every service has either finished, failed or been cancelled.
    /// </summary>
    internal class AutoExposureBatch
    {
        private const string KSlotFormat = "{0}: {1} of {2}";
        private const string KAggregatedFormat = "Camera {0} of {1}";
        private const string KFailedCountFormat = "{0} failed";

        // Above this many cameras the progress text collapses to an aggregated count.
        private const int KMaxSlotCameras = 4;

        private const string KAggregatedSeparator = "   ";
        private const string KDoneText = "Done";
        private const string KCancelledText = "Cancelled";
        private const string KFailedText = "Failed";

        private readonly List<AutoExposureService> _services;
        private readonly CameraManager? _cameraManager;
        private readonly string _title;
        private readonly int _imageCount;

        /// <summary>
        /// Per-camera image count reached, from 0 to _imageCount; services missing here are
        /// ignored, which blocks late events after the batch closes.
        /// </summary>
        private readonly Dictionary<AutoExposureService, int> _progressOf = new();
        private readonly Dictionary<AutoExposureService, string> _statusOf = new();
        private readonly List<string> _failures = new();
        private readonly object _lock = new();

        private ICancelableProgressBar? _progressBar;
        private int _remaining;
        private int _totalDone;
        private bool _startPending;
        private bool _cancelled;
        private bool _hwSynchronizationSuspended;

        /// <summary>
        /// Fires when the whole batch is over. The failure list is empty when every
        /// camera succeeded; <c>cancelled</c> is true when the operator aborted.
        /// </summary>
        public event Action<IReadOnlyList<string>, bool>? Finished;

        public AutoExposureBatch(
            IEnumerable<AutoExposureService> services,
            CameraManager? cameraManager,
            string title,
            int imageCount = 5)
        {
            // The list is copied so that later changes to the source do not change the batch size.
            _services = services.ToList();
            _cameraManager = cameraManager;
            _title = title;
            _imageCount = imageCount;
        }

        /// <summary>
        /// Starts the batch. Returns false (and starts nothing) when there are no
        /// services or auto exposure is already running on at least one of them.
        /// </summary>
        public bool Start()
        {
            if (_services.Count == 0)
                return false;

            if (_services.Any(service => service.IsRunning))
            {
                Logger.LogWarning($"{nameof(AutoExposureBatch)}: Cannot start while auto exposure is already running");
                return false;
            }

            _remaining = _services.Count;
            // Holds back CheckDone while services may settle synchronously inside Start.
            _startPending = true;

            SuspendHwSynchronization();

            foreach (var service in _services)
                _progressOf[service] = 0;

            _progressBar = ProgressBar.Create(_title, CancelAll);
            // One step per image per camera, for example 3 cameras times 5 images gives a maximum
            // of 15.
            _progressBar.SetMax(_services.Count * _imageCount);
            _progressBar.UpdateProgress(0, ProgressText());

            foreach (var service in _services)
            {
                // Handlers are added on every Start and never removed, so reusing these services
                // in another batch leaves this batch subscribed.
                service.Progress += (current, total) => OnProgress(service, current);
                service.Completed += () => OnServiceFinished(service, failureMessage: null);
                service.Cancelled += () => OnServiceFinished(service, failureMessage: KCancelledText);
                service.Failed += message => OnServiceFinished(service, failureMessage: message);
                service.Start(_imageCount);
            }

            _startPending = false;

            // Every service may already have settled synchronously (all cancelled or all
            // failed) before Start returned — make sure the batch still closes.
            CheckDone();
            return true;
        }

        /// <summary>
        /// Cancels every camera in the batch. Each service is expected to settle and
        /// report its own cancellation; the batch closes once they all have.
        /// </summary>
        public void CancelAll()
        {
            // Read when statuses are built, so failures after a cancel are labelled Cancelled.
            _cancelled = true;
            foreach (var service in _services)
                service.Cancel();
        }

        private void OnProgress(AutoExposureService service, int current)
        {
            lock (_lock)
            {
                if (!_progressOf.TryGetValue(service, out var previous))
                    return;

                // Progress that is stale or repeated is dropped, so the bar only moves forward by
                // the difference.
                if (current <= previous)
                    return;

                _progressOf[service] = current;
                // UpdateProgress takes an increment, for example going from 2 to 4 adds 2.
                _progressBar?.UpdateProgress(current - previous, ProgressText());
            }
        }

        private void OnServiceFinished(AutoExposureService service, string? failureMessage)
        {
            lock (_lock)
            {
                if (!_progressOf.TryGetValue(service, out var previous))
                    return;

                // Push the camera to its full score so the bar always finishes every step.
                _progressOf[service] = _imageCount;
                // A failure message of KCancelledText also counts as a failure, so cancelled
                // cameras appear in the failure list.
                _statusOf[service] = failureMessage == null
                    ? KDoneText
                    : (_cancelled ? KCancelledText : KFailedText);

                _totalDone++;
                _remaining--;

                if (failureMessage != null)
                    _failures.Add($"{service.CameraName}: {failureMessage}");

                // Adds the remaining steps, for example a camera at 3 of 5 adds 2.
                _progressBar?.UpdateProgress(_imageCount - previous, ProgressText());
            }

            CheckDone();
        }

        private void CheckDone()
        {
            ICancelableProgressBar? bar;
            List<string> failures;
            string text;

            lock (_lock)
            {
                if (_startPending)
                    return;

                if (_remaining > 0)
                    return;

                if (_progressBar == null)
                    return;

                bar = _progressBar;
                // The bar is cleared under the lock so that only one caller closes it and raises
                // Finished.
                _progressBar = null;

                failures = new List<string>(_failures);
                text = ProgressText();

                _progressOf.Clear();
                _statusOf.Clear();
            }

            // The bar is closed outside the lock so that UI calls and Finished handlers never run
            // while it is held.
            bar.SetTextAndProgress(text, _services.Count * _imageCount);
            bar.Close();

            ResumeHwSynchronization();

            Finished?.Invoke(failures, _cancelled);
        }

        private void SuspendHwSynchronization()
        {
            if (_cameraManager == null || _hwSynchronizationSuspended)
                return;

            _hwSynchronizationSuspended = true;
            _cameraManager.SuspendHwSynchronization();
        }

        private void ResumeHwSynchronization()
        {
            if (_cameraManager == null || !_hwSynchronizationSuspended)
                return;

            _hwSynchronizationSuspended = false;
            _cameraManager.ResumeHwSynchronization();
        }

        private string ProgressText()
        {
            if (_services.Count > KMaxSlotCameras)
            {
                // Many cameras: one aggregated line instead of one per camera.
                var text = string.Format(KAggregatedFormat, Math.Min(_totalDone + 1, _services.Count), _services.Count);
                if (_failures.Count > 0)
                    text += KAggregatedSeparator + string.Format(KFailedCountFormat, _failures.Count);
                return text;
            }

            return string.Join(Environment.NewLine, _services.Select(service =>
            {
                if (_statusOf.TryGetValue(service, out var status))
                    return $"{service.CameraName}: {status}";

                _progressOf.TryGetValue(service, out var progress);
                return string.Format(KSlotFormat, service.CameraName, progress, _imageCount);
            }));
        }
    }
}
