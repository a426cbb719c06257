/*
 * Backs a dialog for choosing which connected camera leads hardware synchronization and for
 * testing whether its trigger reaches the other cameras. The view model mirrors the lead camera id
 * and the enable flag held in a shared CameraEventGroup and subscribes to changes of both. It
 * rebuilds its LeadCamera rows from the CameraManager's connected cameras on activation and
 * whenever the camera list changes. RunTestAsync arms hardware triggering on the tested camera
 * only, fires a capture from it and records which other cameras deliver an image within three
 * seconds, then restores each camera's earlier triggering state. OnAuto runs that test on the
 * stored lead first and then on each other row, and promotes the first row that passes.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera;
using InSight.Definitions;
using InSight.EventGroups;
using InSight.UiMain.UiProgressBar;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.UiTitleBar;

namespace InSight.UiMain.UiCamera.Dialogs
{
    public partial class CameraHwSynchSetupView : Window
    {
        public CameraHwSynchSetupView()
        {
            InitializeComponent();
        }
    }

    public class CameraHwSynchSetupViewModel : UiWindow, IDataEventHandler
    {
        /// <summary>
        /// Values are passed as client ids when subscribing and are cast back in HandleDataEvent to
        /// tell the two sources apart.
        /// </summary>
        private enum EventId
        {
            kLeadCameraChanged,
            kEnableHwSynchronizationChanged
        }

        private readonly CameraManager _cameraManager;
        private readonly CameraEventGroup _cameraEventGroup;

        public ObservableCollection<LeadCamera> LeadCameras { get; } = new ObservableCollection<LeadCamera>();
        public TitleBarViewModel TitleBar { get; private set; }
        public string EnableHwSynchronizationText { get; } = Strings.Lookup("Generic", "Enable Hardware Synchronization");
        public string LeadCameraNameLabel { get; } = Strings.Lookup("Generic", "Lead Camera:");
        /// <summary>
        /// Reads and writes the shared event group directly, so the id is not held in this class.
        /// The setter also resolves the display name from LeadCameras and falls back to "-" when no
        /// row matches, for example with an empty id or a camera that is not connected. The setter
        /// raises no change notification for LeadCameraId itself, so callers notify explicitly.
        /// </summary>
        public string LeadCameraId
        {
            get =>_cameraEventGroup.LeadCamera.Data;
            set
            {
                _cameraEventGroup.LeadCamera.Data = value;

                var leadCamera = LeadCameras.FirstOrDefault(l => l.CameraProxy.GetId() == value);
                if (leadCamera != null)
                {
                    LeadCameraName = leadCamera.CameraProxy.NiceName;
                }
                else
                {
                    LeadCameraName = "-";
                }
            }
        }

        private string _leadCameraName = "-";
        public string LeadCameraName
        {
            get => _leadCameraName;
            set => Set(ref _leadCameraName, value);
        }

        private LeadCamera _selectedLeadCamera;
        public LeadCamera SelectedLeadCamera
        {
            get => _selectedLeadCamera;
            set => Set(ref _selectedLeadCamera, value);
        }

        public FollowerCamera SelectedFollowerCamera { get; set; }

        /// <summary>
        /// Has no local backing field, so the view is told about changes only through the
        /// kEnableHwSynchronizationChanged data event.
        /// </summary>
        public bool EnableHwSynchronization
        {
            get => _cameraEventGroup.EnableHwSynchronization.Data;
            set => _cameraEventGroup.EnableHwSynchronization.Data = value;
        }

        public CameraHwSynchSetupViewModel(
            IPreviewKeyboardHandler keyboardHandler,
            CameraManager cameraManager,
            CameraEventGroup cameraEventGroup)
            : base("CameraHwSynchronizationSetup", "Camera HW Synchronization Setup", keyboardHandler)
        {
            _cameraManager = cameraManager;
            _cameraEventGroup = cameraEventGroup;
            
            // Dispatcher.CurrentDispatcher binds the data events to the thread that constructs the
            // view model, at Normal priority.
            var dispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);
            _cameraEventGroup.LeadCamera.Subscribe(dispatcher, (int)EventId.kLeadCameraChanged);
            _cameraEventGroup.EnableHwSynchronization.Subscribe(dispatcher, (int)EventId.kEnableHwSynchronizationChanged);

            // The camera list can change outside the dialog, and the handler queues a rebuild on
            // the UI thread.
            _cameraManager.CameraListChangedEvent += OnCameraListChanged;
        }

        protected override void OnViewLoaded(object view)
        {
            // TitleBar is an auto property with no notification of its own, so the view is told
            // explicitly once the title bar exists.
            TitleBar = new TitleBarViewModel(this, () => TryCloseAsync(), false);
            NotifyOfPropertyChange(nameof(TitleBar));

            base.OnViewLoaded(view);
        }

        protected override async Task OnDeactivateAsync(bool close, CancellationToken cancellationToken)
        {
            // Rows are disposed only on a real close. A plain deactivation keeps them, and the
            // next activation rebuilds them through Setup.
            if (close)
            {
                DisposeLeadCameras();
            }

            await base.OnDeactivateAsync(close, cancellationToken);
        }

        protected override Task OnActivatedAsync(CancellationToken cancellationToken)
        {
            Logger.LogDebug("Camera HW Synchronization Setup Window is active");
            Setup();

            return Task.CompletedTask;
        }

        private void OnCameraListChanged(ConcurrentDictionary<string, CameraProxy> cameraList)
        {
            // LeadCameras is bound to the view, so the rebuild is queued to the UI thread. The
            // passed dictionary is not used; Setup reads _cameraManager.CameraList again.
            Execute.BeginOnUIThread(() => { Setup(); });
        }

        /// <summary>
        /// Rebuilds every row from cameras that are connected and have a Camera object. Old rows
        /// are disposed before the collection is cleared. Each row's Followers lists every
        /// qualifying camera, including the row's own camera, which RunTestAsync skips. Example:
        /// with A, B and C connected there are three rows, and each lists A, B and C.
        /// </summary>
        private void Setup()
        {
            DisposeLeadCameras();
            LeadCameras.Clear();

            foreach (var cameraProxy in _cameraManager.CameraList.Values.Where(c => c is { Connected: true, Camera: not null }))
            {
                var leadCamera = new LeadCamera(cameraProxy, OnTest, OnHwTriggeringEnabledChanged);
                // Only the row whose id equals the stored lead id starts as leader.
                if (cameraProxy.GetId() == _cameraEventGroup.LeadCamera.Data)
                {
                    leadCamera.IsLeader = true;
                }
                else
                {
                    leadCamera.IsLeader = false;
                }

                LeadCameras.Add(leadCamera);
            }

            foreach (var leadCamera in LeadCameras)
            {
                leadCamera.Followers.Clear();
                foreach (var cameraProxy in _cameraManager.CameraList.Values.Where(c => c is { Connected: true, Camera: not null }))
                {
                    leadCamera.Followers.Add(new FollowerCamera(cameraProxy));
                }
            }

            // Pushes the enable flag into the new rows and reapplies leadership, which demotes the
            // other rows.
            UpdateLeadCameras();
        }

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch ((EventId)clientId)
            {
                case EventId.kLeadCameraChanged:
                    // Writes the event group's current id back through the setter so
                    // LeadCameraName is refreshed. The setter raises no notification, so one is
                    // raised after the rows are updated.
                    LeadCameraId = _cameraEventGroup.LeadCamera.Data;
                    UpdateLeadCameras();
                    NotifyOfPropertyChange(() => LeadCameraId);
                    break;
                case EventId.kEnableHwSynchronizationChanged:
                    UpdateLeadCameras();
                    NotifyOfPropertyChange(() => EnableHwSynchronization);
                    break;
            }
        }

        /// <summary>
        /// Copies the enable flag into every row. If a row matches the stored lead id, it is marked
        /// leader and passed to OnHwTriggeringEnabledChanged, which demotes the others. With no
        /// matching row, every IsLeader flag is left as it was.
        /// </summary>
        private void UpdateLeadCameras()
        {
            foreach (var leadCamera in LeadCameras)
            {
                leadCamera.EnableHwSynchronization = EnableHwSynchronization;
            }

            var currentLeader = LeadCameras.FirstOrDefault(l => l.CameraProxy.GetId() == _cameraEventGroup.LeadCamera.Data);
            if (currentLeader != null)
            {
                currentLeader.IsLeader = true;
                OnHwTriggeringEnabledChanged(currentLeader);
            }
        }

        /// <summary>
        /// Called back by each row (handed to LeadCamera in Setup) and by UpdateLeadCameras. For a
        /// leader row it stores that row's id, then clears IsLeader on every other row that has
        /// hardware triggering enabled. Rows without triggering keep their flag. Finally any row
        /// whose id equals the stored id is marked leader again.
        /// </summary>
        private void OnHwTriggeringEnabledChanged(LeadCamera camera)
        {
            // The stored lead camera, once it is no longer leader, clears the shared lead id, so
            // the last camera to uncheck leadership leaves the id empty.
            if (camera != null && camera.CameraProxy != null && camera.IsLeader)
            {
                LeadCameraId = camera.CameraProxy.GetId();
                foreach (var leadCamera in LeadCameras)
                {
                    if (leadCamera != camera && leadCamera.IsHwTriggeringEnabled)
                    {
                        leadCamera.IsLeader = false;
                    }

                    if (leadCamera.CameraProxy.GetId() == _cameraEventGroup.LeadCamera.Data)
                    {
                        leadCamera.IsLeader = true;
                    }
                }

            }
            else if (camera?.CameraProxy == null || camera.CameraProxy.GetId() == LeadCameraId)
            {
                // A null row or proxy also clears the id. A non-leader row that is not the stored
                // lead leaves the id untouched.
                LeadCameraId = string.Empty;
            }
        }

        /// <summary>
        /// Row callback for a single test. It shows a message and stops when synchronization is
        /// off, and it ignores rows without a proxy. The outcome appears only in the follower
        /// indicators that RunTestAsync sets.
        /// </summary>
        private async void OnTest(LeadCamera leadCamera)
        {
            if (!EnableHwSynchronization)
            {
                await PopupMessage.Show(MessageNumber.NoMessageNumber, TitleBar.WindowTitle, "Hardware synchronization is not enabled.");
                return;
            }

            if (leadCamera?.CameraProxy == null)
                return;

            await RunTestAsync(leadCamera);
        }

        /// <summary>
        /// Enables hardware triggering only on the lead camera, captures a single image from it,
        /// and waits until all other cameras in the lead camera's Followers list have received an image.
        /// </summary>
        /// <param name="progress">
        /// Shared progress bar owned by the caller. When null a local one is created.
        /// </param>
        /// <param name="externalCts">
        /// Shared cancellation token source owned by the caller. When null a local one is created.
        /// </param>
        private async Task<bool> RunTestAsync(
            LeadCamera leadCamera,
            ICancelableProgressBar progress = null,
            CancellationTokenSource externalCts = null)
        {
            Logger.LogDebug("HW Trigger Test: Starting for " + leadCamera.CameraProxy.NiceName);

            // With no hardware triggering support on the tested camera, every follower row,
            // including its own, is marked -1. Nothing is armed or captured, and no other state is
            // touched.
            if (!leadCamera.IsHwTriggeringSupported)
            {
                foreach (var follower in leadCamera.Followers)
                {
                    if (follower.CameraProxy == leadCamera.CameraProxy)
                    {
                        follower.IsTriggerDetected = -1;
                        continue;
                    }

                    follower.IsTriggerDetected = -1;
                }

                return false;
            }

            // Saves every row's current triggering state so the finally block can restore it
            // whatever the outcome.
            var savedStates = new Dictionary<LeadCamera, bool>();
            foreach (var lc in LeadCameras)
            {
                savedStates[lc] = lc.CameraProxy.IsHwTriggeringEnabled;
            }

            foreach (var lc in LeadCameras)
            {
                lc.CameraProxy.IsHwTriggeringEnabled = (lc == leadCamera);
            }

            // A single shared context marked as a trigger test is set on each receiver thread that
            // exists. The finally block resets each one to CaptureContext.Default.
            var testContext = new CaptureContext { IsHwTriggerTest = true };
            foreach (var lc in LeadCameras)
            {
                if (lc.CameraProxy.ImageReceiverThread != null)
                {
                    lc.CameraProxy.ImageReceiverThread.CurrentCaptureContext = testContext;
                }
            }

            // Excludes the tested camera. Example: testing A with followers A, B and C expects 2
            // responses. With only one camera connected the count is 0, no handler is attached and
            // the completion source is never set, so the test waits out the timeout and returns
            // false.
            int expectedFollowerCount = leadCamera.Followers.Count(f => f.CameraProxy != leadCamera.CameraProxy);
            var respondedCameraIds = new HashSet<string>();
            // RunContinuationsAsynchronously keeps the awaiting code from running inline on the
            // camera thread that calls TrySetResult.
            var allRespondedTcs = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);

            // Ownership depends only on whether a progress bar was passed. When OnAuto supplies
            // one, the handlers leave its text alone, and neither the bar nor the token source is
            // disposed here.
            bool ownsProgressAndCts = (progress == null);
            var cts = externalCts ?? new CancellationTokenSource();
            if (progress == null)
            {
                // Standalone test: create and show our own progress bar
                string title = Strings.Lookup("Camera", "HW Trigger Test");
                // The bar's cancel action cancels the token that the timeout delay uses, which
                // ends the wait early as a failure.
                progress = ProgressBar.Create(title, () => cts.Cancel());
                await progress.SetMax(expectedFollowerCount);
                await progress.SetTextAndProgress($"Testing {leadCamera.CameraProxy.NiceName}: waiting for {expectedFollowerCount} cameras...", 0);
            }

            // Subscribe to every camera in the Followers list prior to triggering so a fast
            // trigger response cannot be missed.
            var handlers = new Dictionary<CameraProxy, Action<object>>();
            foreach (var follower in leadCamera.Followers)
            {
                if (follower.CameraProxy == leadCamera.CameraProxy)
                    continue;

                var cameraProxy = follower.CameraProxy;
                // May run on camera threads, so the set and its count are read under a lock. The
                // set ignores duplicates, so repeated images from one camera count once. Example:
                // with 2 expected, images from B, B and then C give counts 1, 1 and 2, and the
                // test completes on C.
                Action<object> handler = (_) =>
                {
                    int count;
                    lock (respondedCameraIds)
                    {
                        respondedCameraIds.Add(cameraProxy.GetId());
                        count = respondedCameraIds.Count;
                    }

                    if (ownsProgressAndCts)
                    {
                        // Fire-and-forget progress update; the handler does not wait for the bar.
                        _ = progress.SetTextAndProgress($"Testing {leadCamera.CameraProxy.NiceName}: received {count} of {expectedFollowerCount}", count);
                    }

                    if (count >= expectedFollowerCount)
                    {
                        // TrySetResult lets images that arrive after completion pass without
                        // error.
                        allRespondedTcs.TrySetResult(true);
                    }
                };

                handlers[cameraProxy] = handler;
                cameraProxy.ImageReceivedEvent += handler;
            }

            bool passed = false;
            try
            {
                // Each test starts its capture with a fresh Guid.
                leadCamera.CameraProxy.StartCapture(Guid.NewGuid());

                // Three-second limit. A cancelled token completes the delay task as cancelled, so
                // WhenAny returns it and the test fails. passed is true only when the completion
                // source finishes first, and reading Result is then non-blocking.
                var timeoutTask = Task.Delay(3000, cts.Token);
                passed = (await Task.WhenAny(allRespondedTcs.Task, timeoutTask)) == allRespondedTcs.Task
                         && allRespondedTcs.Task.Result;

                // Update the trigger indicators
                foreach (var follower in leadCamera.Followers)
                {
                    // The tested camera's own row is always shown as detected. Other rows get 1 if
                    // they responded and -1 otherwise, and this also runs after a timeout or
                    // cancel, so partial results are shown.
                    if (follower.CameraProxy == leadCamera.CameraProxy)
                    {
                        follower.IsTriggerDetected = 1;
                        continue;
                    }

                    bool detected;
                    lock (respondedCameraIds)
                    {
                        detected = respondedCameraIds.Contains(follower.CameraProxy.GetId());
                    }
                    follower.IsTriggerDetected = detected ? 1 : -1;
                }
            }
            finally
            {
                // Disposes only the bar and token source created by this call.
                if (ownsProgressAndCts)
                {
                    cts.Dispose();
                    progress.Close();
                }

                // Unsubscribe from all camera events
                foreach (var kvp in handlers)
                {
                    // Detaches every handler so images arriving after the test no longer touch
                    // this test's set or completion source.
                    kvp.Key.ImageReceivedEvent -= kvp.Value;
                }

                // Restore normal capture context
                foreach (var lc in LeadCameras)
                {
                    if (lc.CameraProxy.ImageReceiverThread != null)
                    {
                        lc.CameraProxy.ImageReceiverThread.CurrentCaptureContext = CaptureContext.Default;
                    }
                }

                // Restores each row's saved triggering state, including the tested camera's.
                foreach (var kvp in savedStates)
                {
                    kvp.Key.CameraProxy.IsHwTriggeringEnabled = kvp.Value;
                }
            }

            // Skipped when StartCapture or the wait throws. The finally block has still restored
            // the cameras, and the exception propagates.
            Logger.LogDebug($"HW Trigger Test: Completed for {leadCamera.CameraProxy.NiceName}, allResponded={passed}");
            return passed;
        }

        /// <summary>
        /// Sets every follower indicator on every row back to 0, the state that is neither detected
        /// (1) nor failed (-1).
        /// </summary>
        public void OnReset()
        {
            foreach(var leadCamera in LeadCameras)
            {
                foreach(var follower in leadCamera.Followers)
                {
                    follower.IsTriggerDetected = 0;
                }
            }
        }
        /// <summary>
        /// Clears all indicators, then shares one progress bar and token source across the tests.
        /// Cancellation is checked after each test returns and stops the run without promoting any
        /// camera. If no camera passes, the stored lead is left unchanged.
        /// </summary>
        public async void OnAuto()
        {
            OnReset();

            if (!EnableHwSynchronization)
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, TitleBar.WindowTitle, "Hardware synchronization is not enabled.");
                return;
            }
            Logger.LogDebug("HW Trigger Auto: Starting auto-detection of lead camera");

            var cts = new CancellationTokenSource();
            var title = Strings.Lookup("Camera", "Auto Detect Lead Camera");
            var progress = ProgressBar.Create(title, () => cts.Cancel());

            try
            {
                int totalCameras = LeadCameras.Count;
                int cameraIndex = 0;

                // Null when the stored id is empty or names a camera that is not connected. In
                // that case every row is tested in the loop below, starting at index 1.
                var currentLeader = LeadCameras.FirstOrDefault(lc => lc.CameraProxy.GetId() == LeadCameraId);

                if (currentLeader != null)
                {
                    await progress.SetMax(totalCameras);
                    // Pre-incrementing inside the text and passing cameraIndex - 1 makes the bar
                    // show tests already finished. Example: with 3 rows the first test reads "1 of
                    // 3" at progress 0.
                    await progress.SetTextAndProgress($"Testing camera {++cameraIndex} of {totalCameras}: {currentLeader.CameraProxy.NiceName}...", cameraIndex - 1);

                    var currentPassed = await RunTestAsync(currentLeader, progress, cts);
                    if (cts.IsCancellationRequested)
                        return;

                    await progress.SetProgress(cameraIndex);

                    // A passing stored lead is kept as it is, and LeadCameraId is not rewritten.
                    if (currentPassed)
                    {
                        Logger.LogDebug("HW Trigger Auto: Current lead camera " + currentLeader.CameraProxy.NiceName + " passed, keeping it");
                        return;
                    }
                }

                foreach (var leadCamera in LeadCameras)
                {
                    if (leadCamera == currentLeader)
                        continue;

                    await progress.SetMax(totalCameras);
                    await progress.SetTextAndProgress($"Testing camera {++cameraIndex} of {totalCameras}: {leadCamera.CameraProxy.NiceName}...", cameraIndex - 1);

                    var passed = await RunTestAsync(leadCamera, progress, cts);
                    if (cts.IsCancellationRequested)
                        return;

                    await progress.SetProgress(cameraIndex);

                    if (!passed)
                        continue;

                    // Promotion follows the same steps as a lead change event. The id is stored,
                    // UpdateLeadCameras demotes the other rows through
                    // OnHwTriggeringEnabledChanged, and the view is notified because the setter
                    // raises nothing.
                    LeadCameraId = leadCamera.CameraProxy.GetId();
                    leadCamera.IsLeader = true;

                    UpdateLeadCameras();
                    NotifyOfPropertyChange(() => LeadCameraId);

                    Logger.LogDebug("HW Trigger Auto: Promoted " + leadCamera.CameraProxy.NiceName + " to lead camera");
                    return;
                }

                Logger.LogDebug("HW Trigger Auto: No camera could trigger all followers");
            }
            finally
            {
                // Runs on every exit path, including the early returns after a pass or a cancel.
                cts.Dispose();
                progress.Close();
            }
        }

        /// <summary>
        /// Disposes the rows but leaves them in the collection; Setup clears it afterwards.
        /// </summary>
        private void DisposeLeadCameras()
        {
            foreach (var leadCamera in LeadCameras)
            {
                leadCamera.Dispose();
            }
        }
    }
}
