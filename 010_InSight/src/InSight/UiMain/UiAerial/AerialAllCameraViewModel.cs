/*
 * Drives the all-cameras tab: it keeps one AerialCameraViewModel per camera and a matching lane
 * view model, and routes each camera's received images to the lane with the same Id. Manual
 * capture goes to the CaptureManager. Timed capture runs through an IntervalTrigger built from the
 * event group's interval, minimum and maximum values. Data events for those values re-clamp and
 * re-notify the bound interval properties. Capture-triggered events count interval captures and
 * record per-camera metrics, and stopping the trigger reports interval statistics. The binding
 * methods filter, colour and commit the interval text box input.
 */
using System;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera;
using InSight.Camera.Services;
using InSight.CaptureManagement;
using InSight.EventGroups;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Logging;
using InSight.UiMain.UiCamera;
using InSight.UiMain.UiCamera.Properties;
using InSight.UiMain.UiAerial.AllCameras;
using P1Infrastructure.Localization;
using System.Windows.Media;
using InSight.UiStatusBar;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// All Cameras view model.
    /// </summary>
    internal class AerialAllCameraViewModel : TabViewModel, IDataEventHandler
    {
        /// <summary>
        /// Used as client ids when subscribing to data events, and cast back in HandleDataEvent.
        /// The minimum and maximum values share one id, so a change to either runs the same limit
        /// update.
        /// </summary>
        private enum EventId
        {
            kCaptureIntervalChanged,
            kCaptureIntervalLimitsChanged
        }

        #region Fields

        private CameraManager _cameraManager;
        private CaptureManager _captureManager;
        private CameraFirmwareService _cameraFirmwareService;
        private CameraTimeSyncService _cameraTimeSyncService;
        private CameraPropertyService _cameraPropertyService;
        private readonly CameraEventGroup _cameraEventGroup;
        /// <summary>
        /// Holds the current interval in milliseconds and its limits. IntervalSliderValue,
        /// IntervalAsText, IntervalMinValue and IntervalMaxValue all read and write through this
        /// object rather than through their own fields.
        /// </summary>
        private IntervalTrigger _intervalTrigger;
        private bool _enableIntervalTrigger;
        /// <summary>
        /// Both steps are 100, matching the 100 ms truncation in the IntervalSliderValue setter, so
        /// a slider step lands on a value the setter keeps unchanged.
        /// </summary>
        private const uint _intervalSliderSmallChange = 100;
        private const uint _intervalSliderLargeChange = 100;
        /// <summary>
        /// Number of interval-sourced capture triggers since the last start. It is reset only in
        /// OnIntervalStartTrigger, so after a stop the last count stays displayed.
        /// </summary>
        private int _intervalCount;
        /// <summary>
        /// -1 means no tick has arrived yet, which IntervalTickAsText shows as "-".
        /// </summary>
        private int _intervalTick = -1;
        private bool _isIntervalActive;

        /// <summary>
        /// Filled lazily from the text box the first time TextBoxValidationColor runs, so valid
        /// input can restore the box's own foreground after it was shown in red.
        /// </summary>
        protected Brush _textColorNormal;
        protected Brush _textColorError = new SolidColorBrush(Colors.Red);
        #endregion

        #region Collections

        /// <summary>
        /// Parallel to CameraViewModelList. AddCameraViewModel creates one lane per added camera,
        /// and lanes are matched back to cameras by reference on removal and by Id for images.
        /// </summary>
        public ObservableCollection<CameraLaneViewModel> CameraLaneList { get; } = new ObservableCollection<CameraLaneViewModel>();

        public ObservableCollection<AerialCameraViewModel> CameraViewModelList { get; } = new ObservableCollection<AerialCameraViewModel>();

        #endregion

        #region Labels

        public string CaptureText { get; } = Strings.Lookup("Generic", "Capture");

        public string AutoExposureText { get; } = Strings.Lookup("Generic", "Auto");

        public string IntervalStartTriggerText { get; } = Strings.Lookup("Generic", "Interval Start");

        public string IntervalStopTriggerText { get; } = Strings.Lookup("Generic", "Interval Stop");

        #endregion

        #region Properties

        public int IntervalProgress { get; set; }
        /// <summary>
        /// OnIntervalTick overwrites this with the trigger's end tick whenever they differ.
        /// </summary>
        public int IntervalMaxProgress { get; set; } = 100; // will be updated

        #endregion

        #region Constructor

        public AerialAllCameraViewModel(string name, CameraManager cameraManager, CaptureManager captureManager, CameraFirmwareService cameraFirmwareService, CameraTimeSyncService cameraTimeSyncService, CameraPropertyService cameraPropertyService, CameraEventGroup cameraEventGroup)
            : base(name)
        {
            _cameraManager = cameraManager;
            _captureManager = captureManager;
            _cameraFirmwareService = cameraFirmwareService;
            _cameraTimeSyncService = cameraTimeSyncService;
            _cameraPropertyService = cameraPropertyService;
            _cameraEventGroup = cameraEventGroup;
            // The trigger reads the capture manager and the three interval data events given here.
            // Its interval is then set again from the current data value below.
            _intervalTrigger = new IntervalTrigger(captureManager, cameraEventGroup.CaptureIntervalMs, cameraEventGroup.CaptureIntervalMinMs, cameraEventGroup.CaptureIntervalMaxMs, true);

            _intervalTrigger.TickEvent += OnIntervalTick;
            _intervalTrigger.DebugStatus += OnIntervalDebugStatus;

            // Subscribe to capture manager image received for logging
            _captureManager.ImageReceived += OnCaptureImageReceived;

            // Subscribe to capture triggered events
            _captureManager.CaptureTriggered += OnCaptureTriggered;

            _intervalTrigger.IntervalMs = cameraEventGroup.CaptureIntervalMs.Data;

            // Subscribe to data events
            var dataEventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);
            // The dispatcher is bound to the thread that constructs this view model, at Normal
            // priority, so HandleDataEvent runs on that thread.
            cameraEventGroup.CaptureIntervalMs.Subscribe(dataEventDispatcher, (int)EventId.kCaptureIntervalChanged);
            cameraEventGroup.CaptureIntervalMinMs.Subscribe(dataEventDispatcher, (int)EventId.kCaptureIntervalLimitsChanged);
            cameraEventGroup.CaptureIntervalMaxMs.Subscribe(dataEventDispatcher, (int)EventId.kCaptureIntervalLimitsChanged);

            // Initialize interval slider state from data events
            UpdateIntervalLimits();
        }

        #endregion

        #region IDataEventHandler

        /// <summary>
        /// An interval change only raises notifications, because the text and slider getters read
        /// the trigger directly. A limit change also re-clamps the current value. Client ids not in
        /// EventId are ignored.
        /// </summary>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch ((EventId)clientId)
            {
                case EventId.kCaptureIntervalChanged:
                    NotifyOfPropertyChange(() => IntervalAsText);
                    NotifyOfPropertyChange(() => IntervalSliderValue);
                    break;
                case EventId.kCaptureIntervalLimitsChanged:
                    UpdateIntervalLimits();
                    break;
            }
        }

        private void UpdateIntervalLimits()
        {
            // The value is clamped into [min, max] and written back through the slider setter, so
            // it is also truncated to a multiple of 100. With max 4750 and a current value of
            // 5000, it clamps to 4750 and is stored as 4700. Math.Clamp throws if the minimum
            // exceeds the maximum.
            IntervalSliderValue = Math.Clamp(IntervalSliderValue, IntervalMinValue, IntervalMaxValue);
            NotifyOfPropertyChange(() => IntervalAsText);
            NotifyOfPropertyChange(() => IntervalSliderValue);
            NotifyOfPropertyChange(() => IntervalMinValue);
            NotifyOfPropertyChange(() => IntervalMaxValue);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Subscribes to the camera's image and connection events, then wraps the camera in a new
        /// lane so ImageReceived can find it by Id.
        /// </summary>
        public void AddCameraViewModel(AerialCameraViewModel cameraViewModel)
        {
            CameraViewModelList.Add(cameraViewModel);
            cameraViewModel.ImageReceivedEvent += ImageReceived;
            cameraViewModel.CameraConnectedEvent += OnCameraConnected;

            var cameraLaneViewModel = new CameraLaneViewModel(cameraViewModel);
            CameraLaneList.Add(cameraLaneViewModel);
        }

        /// <summary>
        /// The lane is found by reference to the camera view model. If several lanes match, the
        /// last one is removed. Any exception is logged as a warning instead of propagating.
        /// </summary>
        public void RemoveCameraViewModel(AerialCameraViewModel cameraViewModel)
        {
            try
            {
                CameraViewModelList.Remove(cameraViewModel);
                cameraViewModel.ImageReceivedEvent -= ImageReceived;

                CameraLaneViewModel? cameraViewModelToRemove = null;
                foreach (var existingLaneViewModel in CameraLaneList)
                {
                    if (existingLaneViewModel.AerialCameraViewModel == cameraViewModel)
                    {
                        cameraViewModelToRemove = existingLaneViewModel;
                    }
                }
                CameraLaneList.Remove(cameraViewModelToRemove);
            }
            catch (Exception e)
            {
                Logger.LogWarning($"Removing a camera, but it is not there. Exception: {e.Message}");
            }
        }

        /// <summary>
        /// Only a call with isIntervalTriggered false reaches the capture manager. With true, the
        /// method does nothing.
        /// </summary>
        public void OnCapture(bool isIntervalTriggered = false, Guid syncGroupId = default)
        {
            if (!isIntervalTriggered)
            {
                // Use CaptureManager's synchronized hardware capture
                _captureManager.ManualCapture();
            }
        }

        public void OnAutoExposure()
        {
            // Perform auto-exposure on each camera
            foreach (AerialCameraViewModel cameraViewModel in CameraViewModelList)
            {
                // Null entries in the list are skipped.
                cameraViewModel?.OnAutoExposure();
            }
        }

        /// <summary>
        /// Setting IsIntervalActive refreshes the button visibility. Resetting the count then makes
        /// IntervalCountText empty until the first interval trigger arrives.
        /// </summary>
        public void OnIntervalStartTrigger()
        {
            _intervalTrigger.Start();
            this.IsIntervalActive = true;
            _intervalCount = 0;
            NotifyOfPropertyChange(() => IntervalCountText);
        }

        /// <summary>
        /// The trigger's recorded intervals are summarised as count, average and maximum with two
        /// decimals. If none were recorded, no status message is shown.
        /// </summary>
        public void OnIntervalStopTrigger()
        {
            _intervalTrigger.Stop();
            this.IsIntervalActive = false;

            // Calculate and display statistics
            var intervals = _intervalTrigger.Intervals;
            if (intervals.Count > 0)
            {
                double avgInterval = intervals.Average();
                double maxInterval = intervals.Max();

                StatusBar.Status($"Intervals: {intervals.Count} Avg={avgInterval:F2} Max={maxInterval:F2}", 10);
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Stores the tick for IntervalTickAsText and updates the progress maximum only when the
        /// end tick changes. A tick of 3 with an end tick of 10 shows "3/10" and a progress of 3
        /// out of 10.
        /// </summary>
        private void OnIntervalTick(int tick, int endTick)
        {
            _intervalTick = tick;
            NotifyOfPropertyChange(() => IntervalTickAsText);
            if (endTick != IntervalMaxProgress)
            {
                IntervalMaxProgress = endTick;
                NotifyOfPropertyChange(() => IntervalMaxProgress);
            }
            IntervalProgress = tick;
            NotifyOfPropertyChange(() => IntervalProgress);
        }

        private void OnCaptureImageReceived(CaptureImageReceivedEventArgs args)
        {
            Logger.LogDebug($"AerialAllCameraViewModel received image: Camera={args.CameraId}, Sequence={args.SequenceNumber}, SequenceId={args.CaptureSequenceId}");
        }

        private void OnIntervalDebugStatus(string msg)
        {
            StatusBar.Status(msg, 10);
        }

        /// <summary>
        /// Only the exact source string "IntervalTrigger" counts as an interval trigger. Every
        /// other source is recorded as a manual trigger on each camera.
        /// </summary>
        private void OnCaptureTriggered(CaptureTriggeredEventArgs args)
        {
            // Check if this is an interval trigger and count it
            bool isIntervalTrigger = args.TriggerSource == "IntervalTrigger";
            if (isIntervalTrigger)
            {
                _intervalCount++;
            }

            // Log the capture trigger event
            Logger.LogDebug($"AerialAllCameraViewModel: Capture triggered by {args.TriggerSource} with SyncGroupId {args.SyncGroupId}");

            // Record trigger time for all cameras
            foreach (AerialCameraViewModel cameraViewModel in CameraViewModelList)
            {
                if (isIntervalTrigger)
                {
                    // The null-conditional chain skips cameras that have no image model or no
                    // capture metrics.
                    cameraViewModel?.ImageModel?.GetCaptureMetrics()?.RecordIntervalTrigger();
                }
                else
                {
                    cameraViewModel?.ImageModel?.GetCaptureMetrics()?.RecordManualTrigger();
                }
            }

            // Update UI to show the new count
            if (isIntervalTrigger)
            {
                // The count is incremented on whichever thread raised the event, but the change
                // notification is posted to the UI thread.
                Execute.BeginOnUIThread(() =>
                {
                    NotifyOfPropertyChange(() => IntervalCountText);
                });
            }
        }

        private void OnCameraConnected(CameraProxy cameraProxy, bool isConnected)
        {
            Logger.LogDebug($"AllCameras: {cameraProxy.SerialNo} connected={isConnected}");
        }

        private void ImageReceived(CameraImageViewModel imageModel, CameraProxy cameraProxy, string fullPath)
        {
            foreach (CameraLaneViewModel cameraLaneViewModel in CameraLaneList)
            {
                // Every lane whose Id equals the proxy's Id gets the image. If no lane matches,
                // the image is not shown in any lane.
                if (cameraLaneViewModel.Id == cameraProxy.Id)
                {
                    cameraLaneViewModel.AddImage(imageModel, fullPath);
                }
            }
        }

        #endregion

        #region Binding Methods

        /// <summary>
        /// On Enter, pushes the text box's bound Text to its source at once. Other keys, and calls
        /// from controls that are not text boxes or carry no key arguments, are ignored.
        /// </summary>
        public void TextBoxEnterUpdate(ActionExecutionContext context)
        {
            // TextBox Enter key handling
            KeyEventArgs? keyEventArgs = context.EventArgs as KeyEventArgs;
            TextBox? textBox = context.Source as TextBox;

            if (textBox == null || keyEventArgs == null)
            {
                return;
            }

            if (keyEventArgs.Key == Key.Enter)
            {
                DependencyProperty prop = TextBox.TextProperty;

                BindingExpression binding = BindingOperations.GetBindingExpression(textBox, prop);
                if (binding != null)
                {
                    binding.UpdateSource();
                }
            }
        }

        /// <summary>
        /// Parses the text as an unsigned integer and accepts it only within the inclusive limits.
        /// On success it writes directly to the trigger without the 100 ms truncation: with limits
        /// 100 and 5000, "1250" stores 1250, whereas the slider setter would store 1200.
        /// </summary>
        public bool IsTextBoxTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
        {
            if (uint.TryParse(text, out uint value))
            {
                if (value >= IntervalMinValue && value <= IntervalMaxValue)
                {
                    _intervalTrigger.IntervalMs = value;
                    NotifyOfPropertyChange(() => IntervalSliderValue);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Builds the text as it would look once the typed characters are inserted at the caret,
        /// and cancels the input if that is not an unsigned integer. For "12" with the caret at 1,
        /// typing "5" tests "152". The range is not checked here, so out-of-range digits are let
        /// through and shown in red by TextBoxValidationColor.
        /// </summary>
        public virtual void TextBoxValidationReject(ActionExecutionContext context)
        {
            // Handle TextBox validation rejection
            TextBox? textBox = context.Source as TextBox;
            if (textBox == null)
            {
                return;
            }

            TextCompositionEventArgs? e = context.EventArgs as TextCompositionEventArgs;
            if (e == null)
            {
                return;
            }

            string text;
            if (textBox.CaretIndex == textBox.Text.Length)
            {
                text = textBox.Text + e.Text;
            }
            else
            {
                text = textBox.Text.Substring(0, textBox.CaretIndex) + e.Text + textBox.Text.Substring(textBox.CaretIndex);
            }

            if (uint.TryParse(text, out uint _))
            {
                e.Handled = false;
            }
            else
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Besides colouring, a valid text commits the interval through IsTextBoxTextValid, so
        /// typing a value in range updates the trigger immediately.
        /// </summary>
        public virtual void TextBoxValidationColor(ActionExecutionContext context)
        {
            // Handle TextBox validation coloring
            TextBox? textBox = context.Source as TextBox;
            if (textBox == null)
            {
                return;
            }

            if (_textColorNormal == null)
            {
                _textColorNormal = textBox.Foreground;
            }

            bool isValid = IsTextBoxTextValid(textBox.Text, TextBoxValidationAction.Color);
            if (isValid)
            {
                textBox.Foreground = _textColorNormal;
            }
            else
            {
                textBox.Foreground = _textColorError;
            }
        }

        #endregion

        #region Binding Properties - Capture Tab

        public string IntervalLabel => Strings.Lookup("Camera", "Interval (ms):");

        /// <summary>
        /// Also raises notifications for the inverse flag and for all three capture-button
        /// visibilities, which depend on this value.
        /// </summary>
        public bool IsIntervalActive
        {
            get
            {
                return _isIntervalActive;
            }
            set
            {
                Set(ref _isIntervalActive, value);
                NotifyOfPropertyChange(() => IsIntervalNotActive);
                UpdateCaptureButtons();
            }
        }

        public bool IsIntervalNotActive => !_isIntervalActive;

        /// <summary>
        /// The setter discards the incoming value and only raises a notification. The interval
        /// changes only through IsTextBoxTextValid or the slider setter.
        /// </summary>
        public string IntervalAsText
        {
            get
            {
                return _intervalTrigger.IntervalMs.ToString();
            }
            set
            {
                NotifyOfPropertyChange(() => IntervalAsText);
            }
        }

        /// <summary>
        /// Integer division truncates, so 1299 becomes 1200 and 99 becomes 0. The setter does not
        /// clamp; UpdateIntervalLimits clamps before calling it.
        /// </summary>
        public uint IntervalSliderValue
        {
            get { return _intervalTrigger.IntervalMs; }
            set
            {
                // Snap to nearest 100 ms
                value /= 100;
                value *= 100;
                _intervalTrigger.IntervalMs = value;
                NotifyOfPropertyChange(() => IntervalSliderValue);
                NotifyOfPropertyChange(() => IntervalAsText);
            }
        }

        public uint IntervalSliderSmallChange => _intervalSliderSmallChange;
        public uint IntervalSliderLargeChange => _intervalSliderLargeChange;

        public uint IntervalMinValue => _intervalTrigger.MinimumIntervalMs;
        public uint IntervalMaxValue => _intervalTrigger.MaximumIntervalMs;

        /// <summary>
        /// The setter only logs and leaves the tick unchanged.
        /// </summary>
        public string IntervalTickAsText
        {
            get
            {
                if (_intervalTick < 0)
                {
                    return "-";
                }
                return $"{_intervalTick}/{IntervalMaxProgress}";
            }
            set
            {
                Logger.LogDebug("Should not be set");
            }
        }

        public string IntervalCountText
        {
            get
            {
                if (_intervalCount < 1)
                {
                    return "";
                }
                return $"{_intervalCount}";
            }
        }

        /// <summary>
        /// Switches between manual and interval mode. Enabled hides the capture button and shows
        /// the start button while no interval run is active.
        /// </summary>
        public bool EnableIntervalTrigger
        {
            get
            {
                return _enableIntervalTrigger;
            }
            set
            {
                Set(ref _enableIntervalTrigger, value);
                UpdateCaptureButtons();
            }
        }

        /// <summary>
        /// With interval mode enabled and no run active, only the start button shows. During a run,
        /// the stop button shows whatever EnableIntervalTrigger is.
        /// </summary>
        public bool ShowIntervalStartButton
        {
            get
            {
                return !_isIntervalActive && _enableIntervalTrigger;
            }
        }

        public bool ShowIntervalStopButton
        {
            get
            {
                return _isIntervalActive;
            }
        }

        public bool ShowCaptureButton
        {
            get
            {
                return !_enableIntervalTrigger;
            }
        }

        public bool IsEnabled => true;


        /// <summary>
        /// Must run after either IsIntervalActive or EnableIntervalTrigger changes, because the
        /// three visibility getters have no notifications of their own.
        /// </summary>
        private void UpdateCaptureButtons()
        {
            NotifyOfPropertyChange(() => ShowIntervalStartButton);
            NotifyOfPropertyChange(() => ShowIntervalStopButton);
            NotifyOfPropertyChange(() => ShowCaptureButton);
        }

        #endregion


    }
}
