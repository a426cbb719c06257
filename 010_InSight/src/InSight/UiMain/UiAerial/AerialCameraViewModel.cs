/*
 * Runs one camera tab for an aerial camera. It reacts to the proxy's change, connect, disconnect
 * and ready events. Opening builds an image view model and a property browser on the UI thread,
 * and closing tears them down and clears the alarms. Open hands the setup to a worker thread and
 * uses the _isOpen and _isOpening flags to refuse a second open, and Close, Dispose and the
 * availability handlers check the same flags. The tab menu offers a firmware upload and a log file
 * download. While a firmware update is being tracked, a shared flag sends camera messages to the
 * progress bar instead of the alarm list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Forms;
using StatusBar = InSight.UiStatusBar.StatusBar;
using Caliburn.Micro;
using InSight.Camera;
using InSight.Camera.Alarms;
using InSight.Camera.Services;
using InSight.CaptureManagement;
using InSight.Definitions;
using InSight.UIAlarms;
using InSight.UiMain.UiCamera;
using InSight.UiMain.UiCamera.Dialogs;
using InSight.UiMain.UiCamera.Properties;
using InSight.UiMain.UiProgressBar;
using InSight.UiStatusBar;
using InSight.EventGroups;
using Microsoft.Win32;
using P1.CameraSdk;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// Holds its four proxy event subscriptions from construction until Dispose(true). The image
    /// and property child models exist only between a successful open and Close.
    /// </summary>
    class AerialCameraViewModel: TabViewModel, IDisposable
    {
        /// <summary>
        /// Camera property ids. SyncTimeToPC writes a formatted time string to PropIdCameraTime,
        /// and UpdateUnsavedImages reads an integer count from PropIdUnsavedCaptureCount.
        /// </summary>
        private const uint PropIdCameraTime = 235u;
        private const uint PropIdUnsavedCaptureCount = 1200u;
        private const uint PropIdReadyForSnapshot = 1201u;
        private const uint PropIdMessages = 1206u;
        private const uint PropIdAckMessage = 1207u;
        /// <summary>
        /// The ready-for-snapshot value that GetIsReadyForCapture treats as ready. Any other value,
        /// a null value or a missing property counts as not ready.
        /// </summary>
        private const long ReadyForSnapshotReady = 1L;

        private bool _disposed;
        /// <summary>
        /// Incremented by OnCapture and OnAutoExposure each time the proxy reports not ready, and
        /// reset to zero in Close.
        /// </summary>
        private int _notReadyCount = 0;

        private CameraProxy _cameraProxy;
        private CaptureManager _captureManager;
        private CameraFirmwareService _cameraFirmwareService;
        private CameraTimeSyncService _cameraTimeSyncService;
        private CameraPropertyService _cameraPropertyService;
        private CameraHwTriggerService _cameraHwTriggerService;
        private string _popupTitle;

        private P1WindowsFoundation.KeyboardManager.IPreviewKeyboardHandler _keyboardHandler;
        private global::Caliburn.Micro.IWindowManager _windowManager;
        private CameraSettingsEventGroup _cameraSettingsEventGroup;
        /// <summary>
        /// Callbacks from the owner. The first two are passed into each new CameraImageViewModel,
        /// and _onProxyChanged is called with this instance after the tab name is refreshed.
        /// </summary>
        private readonly Action<string> _onImageReceived;
        private readonly Action<string, bool> _selectImageForViewing;
        private readonly Action<AerialCameraViewModel> _onProxyChanged;
        /// <summary>
        /// Re-raised to listeners: property changes and connection changes from the property
        /// browser, and received images from the image model.
        /// </summary>
        public event Action<CameraProxy, uint>? PropertyChangedEvent;
        public event Action<CameraProxy, bool>? CameraConnectedEvent;
        public event Action<CameraImageViewModel, CameraProxy, string>? ImageReceivedEvent;

        private CameraImageViewModel? _imageModel;
        public CameraImageViewModel? ImageModel
        {
            get { return _imageModel; }
            private set => Set(ref _imageModel, value);
        }
        private PropertyBrowserViewModel? _propertyModel;
        public PropertyBrowserViewModel? PropertyModel
        {
            get { return _propertyModel; }
            private set => Set(ref _propertyModel, value);
        }

        private CameraSettingsSet _cameraSettingsSet;
        /// <summary>
        /// Selected set index recorded when the tab was hidden. OnVisible compares it with the
        /// current selection to see whether the set changed while the tab was not shown.
        /// </summary>
        private int _propertySetIndex;
        /// <summary>
        /// _isOpen is set only at the end of the UI-thread open and is cleared first thing in
        /// Close. _isOpening covers the span from Open until the finally block in OpenCamera. Both
        /// are checked so a second open is refused.
        /// </summary>
        private bool _isOpen = false;
        private bool _isOpening = false;
        /// <summary>
        /// Set when the user toggles the connection. It stops automatic opening on availability or
        /// reconnection until OnCameraAvailableChange sees the camera unavailable or unexpected.
        /// </summary>
        private bool _isManuallyOpenClosed = false;

        private AlarmList? _alarmList;
        private AlarmListViewModel? _alarmViewModel;

        /// <summary>
        /// Items created by PopulateMenu, kept so that later connection changes can enable or
        /// disable them.
        /// </summary>
        private List<System.Windows.Controls.MenuItem> _cameraMenuList = new List<System.Windows.Controls.MenuItem>();

        // Firmware update tracking
        private bool _firmwareUpdateInProgress = false;
        /// <summary>
        /// Valid only while ShowFirmwareUpdateProgress is tracking an update. OnMessageReceived
        /// shows camera messages on this bar and collects them in the list for the final popup.
        /// </summary>
        private ICancelableProgressBar? _firmwareProgressBar;
        private readonly List<string> _firmwareCameraMessages = new();

        // Messages the camera naturally emits while applying a firmware update.
        // These are expected and informational, not actionable alarms.
        private static readonly string[] _expectedFirmwareUpdateMessages = new[]
        {
            "global shutter"
        };

        /// <summary>
        /// Holds the target path of the last successful download and is reset to empty after a
        /// failed one.
        /// </summary>
        private string _lastDownloadedFileName = string.Empty;

        /// <summary>
        /// Stores the services and callbacks and takes the current set index as the visibility
        /// baseline. It then subscribes to proxy events, which stay hooked until Dispose(true). The
        /// alarm view model wraps the list read from the proxy's AlarmList.
        /// </summary>
        public AerialCameraViewModel(string name, IPreviewKeyboardHandler keyboardHandler, IWindowManager windowManager, CameraProxy cameraProxy, CaptureManager captureManager, CameraFirmwareService cameraFirmwareService, CameraTimeSyncService cameraTimeSyncService, CameraPropertyService cameraPropertyService, CameraHwTriggerService cameraHwTriggerService, Action<AerialCameraViewModel> onProxyChanged, Action<string> onImageReceived, Action<string, bool> selectImageForViewing, CameraSettingsSet cameraSettingsSet) : base(name)
        {
            _cameraProxy = cameraProxy;
            _captureManager = captureManager;
            _cameraFirmwareService = cameraFirmwareService;
            _cameraTimeSyncService = cameraTimeSyncService;
            _cameraPropertyService = cameraPropertyService;
            _cameraHwTriggerService = cameraHwTriggerService;
            _popupTitle = "Camera " + name;
            _keyboardHandler = keyboardHandler;
            _windowManager = windowManager;
            _cameraSettingsEventGroup = cameraProxy.CameraSettingsEventGroup;
            _onProxyChanged = onProxyChanged;
            _onImageReceived = onImageReceived;
            _selectImageForViewing = selectImageForViewing;
            _cameraSettingsSet = cameraSettingsSet;

            _alarmList = cameraProxy.AlarmList;
            _alarmViewModel = new AlarmListViewModel(_alarmList);

            // The indicator starts red until a connection report or a ready state turns it yellow
            // or green.
            IndicatorBrush = _redBrush;

            _propertySetIndex = _cameraSettingsSet.SelectedIndex;

            _cameraProxy.ChangedEvent += OnCameraProxyChanged;
            _cameraProxy.ConnectedEvent += OnCameraConnected;
            _cameraProxy.DisconnectedEvent += OnCameraDisconnected;
            _cameraProxy.ReadyForCaptureChanged += OnReadyForCaptureChanged;
            IsIndicatorButtonEnabled = true;
        }

        /// <summary>
        /// Rebuilds the property browser only if the selected property set changed since
        /// OnInvisible recorded it. Otherwise it creates a busy cursor synchronously on the
        /// dispatcher and queues its disposal at ApplicationIdle priority. The cursor therefore
        /// stays until the dispatcher has done its higher-priority work for the newly visible tab.
        /// </summary>
        protected override void OnVisible()
        {
            if (_propertySetIndex != _cameraSettingsSet.SelectedIndex)
            {
                SetupPropertyModel();
            }
            else
            {
                UiBusyCursor? uiBusyCursor = null;
                System.Windows.Application.Current.Dispatcher.Invoke(() => uiBusyCursor = new UiBusyCursor());
                System.Windows.Application.Current.Dispatcher.BeginInvoke(() => uiBusyCursor?.Dispose(), System.Windows.Threading.DispatcherPriority.ApplicationIdle);
            }
        }

        protected override void OnInvisible()
        {
            _propertySetIndex = _cameraSettingsSet.SelectedIndex;
        }

        /// <summary>
        /// A user-initiated toggle. Marking it manual stops OnCameraAvailableChange and
        /// OnCameraConnected from reopening the camera automatically.
        /// </summary>
        public void OnConnect()
        {
            _isManuallyOpenClosed = true;
            Connect();
        }

        /// <summary>
        /// Toggles on _isOpen alone. While an open is still running _isOpen is false, so a second
        /// call reaches Open, which only logs a warning.
        /// </summary>
        public void Connect()
        {
            if (_isOpen)
            {
                Close();
            }
            else
            {
                Open();
            }
        }

        public override void PopulateMenu(P1WindowsFoundation.Window.Menu menu)
        {
            // Cleared first so that items from an earlier menu no longer follow connection
            // changes. New items start enabled only if the camera is connected at this moment.
            _cameraMenuList.Clear();
            _cameraMenuList.Add(menu.AddActionMenu("Update Firmware...", UpdateCameraFirmware));
            _cameraMenuList.Add(menu.AddActionMenu("Download Logfile...", DownloadLogFile));

            foreach (var item in _cameraMenuList)
            {
                item.IsEnabled = IsConnected;
            }
        }

        /// <summary>
        /// Suggests a file name built from the camera serial, so serial X1 suggests X1.Log. It
        /// falls back to Camera.Log when the proxy or the serial is null or empty.
        /// </summary>
        private void DownloadLogFile()
        {
            string cameraSerial = _cameraProxy?.SerialNo;
            if (string.IsNullOrEmpty(cameraSerial))
            {
                cameraSerial = "Camera";
            }

            Logger.LogDebug("Download LogFile");
            var fileDescriptor = new FileDescriptor
            {
                Id = "107",
                Name = cameraSerial + ".Log",
                Description = "Camera Log File"
            };
            Download(fileDescriptor);
        }

        /// <summary>
        /// Asks for a target path, then downloads the file whose numeric id is in the descriptor.
        /// Cancelling the dialog returns without a popup or a log entry. An exception from the
        /// dialog or the camera call is logged, and a failure popup is shown.
        /// </summary>
        private void Download(FileDescriptor fileDescriptor)
        {
            if (!IsConnected)
            {
                Logger.LogWarning("Camera is not connected, cannot download file " + fileDescriptor.Name);
                return;
            }

            string fileName = string.Empty;
            bool success = false;
            string result;
            try
            {
                string fName = fileDescriptor.Name ?? "";
                using (var saveFileDialog = new System.Windows.Forms.SaveFileDialog())
                {
                    saveFileDialog.FileName = fName;
                    saveFileDialog.Title = Strings.Lookup("Generic", "Download");
                    if (saveFileDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                    {
                        return;
                    }

                    fileName = saveFileDialog.FileName;
                }

                // The id must parse as an int and convert back to the same text, so "107" passes
                // while " 107" or "0107" do not. If it fails, success stays false and the failure
                // popup appears without any download being attempted.
                if (int.TryParse(fileDescriptor.Id, out int downloadFileId) && downloadFileId.ToString() == fileDescriptor.Id)
                {
                    using (new BusyCursor())
                    {
                        // Runs synchronously under a busy cursor. success is set only if
                        // DownloadFile returns without throwing.
                        _cameraProxy.Camera.DownloadFile((DownloadFileId)downloadFileId, fileName);
                        success = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Could not download file. " + ex.Message);
            }

            if (success)
            {
                result = Strings.Lookup("Camera", "successfully downloaded to");
                _lastDownloadedFileName = fileName;
                PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Camera", "Download Successful"), $"Successfully downloaded file '{fileDescriptor.Description}' to '{fileName}'", null, true);
            }
            else
            {
                result = Strings.Lookup("Camera", "failed to download to");
                _lastDownloadedFileName = string.Empty;
                PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Camera", "Download Failed"), $"Could not download file '{fileDescriptor.Description}' to '{fileName}'", null, true);
            }

            Logger.LogDebug($"'{fileDescriptor.Description}' {result} '{fileName}'");
        }

        /// <summary>
        /// Lets the user pick a firmware file, uploads it to the connected camera and then starts
        /// progress tracking. If the camera is not connected when the dialog closes, nothing
        /// happens and no message is shown. An upload exception is reported on the status bar, and
        /// tracking is not started.
        /// </summary>
        private void UpdateCameraFirmware()
        {
            string path = null;
            string fileName = "";
            var openFileDialog = new Microsoft.Win32.OpenFileDialog
            {
                Multiselect = false,
                CheckFileExists = true,
                CheckPathExists = true,
                ValidateNames = false,
                FileName = fileName,
                Filter = "Firmware (*.fwr)|*.fwr|Firmware Package (*.fwp)|*.fwp|All Files|*.*"
            };

            bool? dialogResult = openFileDialog.ShowDialog();
            // A null or false dialog result means the user cancelled, so nothing is uploaded.
            if (!dialogResult.HasValue || !dialogResult.Value)
            {
                return;
            }

            path = openFileDialog.FileName;

            if (IsConnected)
            {
                using (new UiBusyCursor())
                {
                    CameraProxy proxyToUse = _cameraProxy;
                    try
                    {
                        proxyToUse.Camera.UploadFile(UploadFileId.Firmware, path);
                        // Invoke on the current thread's own dispatcher runs
                        // ShowFirmwareUpdateProgress inline. Because that method is async void,
                        // control comes back here at its first await, and the busy cursor is
                        // disposed while tracking continues.
                        System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(new Action(ShowFirmwareUpdateProgress));
                        return;
                    }
                    catch (Exception ex)
                    {
                        StatusBar.Status(Strings.Lookup("Generic", "Firmware was rejected") + "\n" + ex.Message);
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Shows a cancellable progress bar, listens to the firmware service's progress events and
        /// awaits TrackFirmwareUpdateAsync. The bool it returns picks either the success path,
        /// which reopens the camera, or the failure popup. While it runs, the shared firmware
        /// fields change what OnMessageReceived does. The finally block resets them and unhooks the
        /// handler on every outcome, including exceptions.
        /// </summary>
        private async void ShowFirmwareUpdateProgress()
        {
            CameraProxy proxy = _cameraProxy;
            if (proxy == null || _cameraFirmwareService == null)
            {
                return;
            }

            bool cancelFirmwareProgress = false;
            int statusId = StatusBar.Status(Strings.Lookup("Generic", "Update firmware"));
            // The cancel callback only sets a local flag. Later progress events are ignored and
            // the outcome is reported as cancelled, but the flag is not passed to the tracking
            // call.
            ICancelableProgressBar progress = InSight.UiMain.UiProgressBar.ProgressBar.Create("Download Firmware", () => cancelFirmwareProgress = true);
            await progress.SetMax(100);
            await progress.SetProgress(1);

            // Starts at 1 to match the initial bar value, so a first event at 1% with no new
            // message is skipped.
            int lastProgressPercent = 1;
            string? lastMessage = null;
            _firmwareCameraMessages.Clear();
            _firmwareProgressBar = progress;
            _firmwareUpdateInProgress = true;

            // Local handler over the captured bar, cancel flag and last values. The percentage is
            // computed in long: step 37 of 200 gives 3700 / 200 = 18. A MaxSteps of zero or less
            // gives 0, and the result is clamped to 0..100. An event is skipped when neither the
            // percentage nor a non-empty message has changed.
            async void OnFirmwareProgress(object? sender, FirmwareProgressEventArgs args)
            {
                if (cancelFirmwareProgress)
                {
                    return;
                }

                int percent = args.MaxSteps > 0 ? (int)((long)args.CurrentStep * 100 / args.MaxSteps) : 0;
                percent = Math.Clamp(percent, 0, 100);

                bool messageChanged = !string.IsNullOrEmpty(args.Message) && args.Message != lastMessage;
                if (percent == lastProgressPercent && !messageChanged)
                {
                    return;
                }

                lastProgressPercent = percent;
                if (messageChanged)
                {
                    lastMessage = args.Message;
                    await progress.SetTextAndProgress(args.Message!, percent);
                }
                else
                {
                    await progress.SetProgress(percent);
                }
            }

            _cameraFirmwareService.ProgressChanged += OnFirmwareProgress;

            bool rebootDetected;
            try
            {
                // An exception here counts as no reboot detected, so the user gets the failure
                // popup instead of an unhandled error.
                rebootDetected = await _cameraFirmwareService.TrackFirmwareUpdateAsync(proxy, 120, 210);
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Firmware update tracking failed. " + ex.Message);
                rebootDetected = false;
            }
            finally
            {
                // Runs on success, failure and exception alike. OnMessageReceived goes back to
                // raising alarms, and the bar closes before any popup appears.
                _cameraFirmwareService.ProgressChanged -= OnFirmwareProgress;
                _firmwareUpdateInProgress = false;
                _firmwareProgressBar = null;
                progress.Close();
            }

            // Surface every camera message that arrived during the update so the user sees
            // exactly what the camera reported along the way (progress, `not present`, incompatible, etc.).
            string cameraMessageContent = _firmwareCameraMessages.Count > 0
                ? "\n\n" + string.Join("\n", _firmwareCameraMessages)
                : string.Empty;
            // With collected messages a and b, the popup text gets a blank line followed by a and
            // b on separate lines; with none, nothing is added. The list is emptied here so the
            // next update starts fresh.
            _firmwareCameraMessages.Clear();

            // Cancellation overrides the tracking result: the camera is not reopened and no popup
            // is shown, even if a reboot was detected.
            if (cancelFirmwareProgress)
            {
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "cancelled"));
                return;
            }

            if (rebootDetected)
            {
                // Reopens after the detected reboot. If the camera is already open or opening,
                // Open only logs a warning.
                Open();
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "completed"));
                await PopupMessage.Show(MessageNumber.NoMessageNumber, "Firmware Update", "The firmware of camera " + Name + " was updated successfully and the camera has reconnected." + cameraMessageContent);
            }
            else
            {
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "failed"));
                await PopupMessage.Show(MessageNumber.NoMessageNumber, "Firmware Update", "The firmware update of camera " + Name + " did not complete. Please check the camera and try again." + cameraMessageContent);
            }
        }

        /// <summary>
        /// Adds the alarm through Caliburn's Execute.OnUIThread, which waits for the action to
        /// finish, so key holds the new alarm's key on return. The status bar line is posted only
        /// when the returned alarm's Count is 1.
        /// </summary>
        private int AddAlarm(Camera.Alarms.AlarmId id, bool unique)
        {
            int key = 0;
            Execute.OnUIThread(() =>
            {
                Camera.Alarms.Alarm alarm = _alarmList.AddAlarm(id, unique);
                key = alarm.Key;
                if (alarm.Count == 1)
                {
                    StatusBar.Status("Alarm: " + _cameraProxy.SerialNo + ": " + alarm.Message);
                }
                AlarmBrush = _redBrush;
                IsAlarmVisible = true;
                IsAlarmFlashing = true;
            });
            return key;
        }

        /// <summary>
        /// Hides the alarm indicator only when no active alarms remain. Otherwise its visibility
        /// and flashing are left unchanged.
        /// </summary>
        private void RemoveAlarm(int key)
        {
            _alarmList.RemoveAlarm(key);
            if (_alarmList.ActiveAlarms.Count == 0)
            {
                AlarmBrush = _redBrush;
                IsAlarmVisible = false;
                IsAlarmFlashing = false;
            }
        }

        /// <summary>
        /// Empties the whole list and resets the indicator to hidden and not flashing, with the red
        /// brush ready for the next alarm.
        /// </summary>
        private void ClearAlarms()
        {
            _alarmList.Clear();
            AlarmBrush = _redBrush;
            IsAlarmVisible = false;
            IsAlarmFlashing = false;
        }

        /// <summary>
        /// Shows the alarm list in a popup. On OK, a set ClearAlarms flag removes every alarm.
        /// Otherwise the indicator stays visible, stops flashing and turns green to mark the alarms
        /// as seen.
        /// </summary>
        public void OnAlarm()
        {
            string ? cameraSerial = _cameraProxy?.SerialNo;
            string title = $"Camera " + cameraSerial + " Alarms";
            PopupMessage.ShowOkWithContent(MessageNumber.NoMessageNumber, title, _alarmViewModel, () =>
            {
                if(_alarmViewModel.ClearAlarms)
                {
                    ClearAlarms();
                }
                else
                {
                    IsAlarmVisible = true;
                    IsAlarmFlashing = false;
                    AlarmBrush = _greenBrush;
                }
            });
        }

        /// <summary>
        /// _isOpening is set on the calling thread before OpenCamera is queued on the thread pool.
        /// A second call that arrives before the worker starts is therefore already refused. The
        /// indicator flashes until the finally block in OpenCamera stops it.
        /// </summary>
        private void Open()
        {
            if (_isOpen || _isOpening)
            {
                Logger.LogWarning("Camera is opened while already being open " + _cameraProxy.SerialNo);
            }
            else
            {
                _isOpening = true;
                if (_cameraProxy != null)
                {
                    IsIndicatorFlashing = true;
                    Task.Run(() =>
                    {
                        OpenCamera();
                    });
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread. If the proxy is not connected, nothing is built and
        /// _isOpen stays false, but the finally block still clears _isOpening and completes the
        /// status entry. Building the models inside Execute.OnUIThread blocks this worker until the
        /// UI thread finishes, so the finally block runs after _isOpen is set.
        /// </summary>
        private void OpenCamera()
        {
            int statusId = StatusBar.Status(Strings.Lookup("Generic", "Open camera") + " " + Name);
            try
            {
                if (_cameraProxy.Connected)
                {
                    Execute.OnUIThread(() =>
                    {
                        // The image model gets the capture folder from the settings event group
                        // and the owner's image callbacks. Its ImageReceivedEvent is passed on
                        // unchanged through OnImageReceived.
                        ImageModel = new CameraImageViewModel(_cameraProxy, _cameraSettingsEventGroup.CaptureFolder, _onImageReceived, _selectImageForViewing, _captureManager);
                        ImageModel.ImageReceivedEvent += OnImageReceived;
                        // CaptureManager reports images from every camera, and
                        // OnCaptureImageReceived keeps only those whose camera id matches this
                        // proxy.
                        _captureManager.ImageReceived += OnCaptureImageReceived;

                        PropertyModel = new PropertyBrowserViewModel(_keyboardHandler, _windowManager, _cameraProxy);
                        PropertyModel.ConnectedEvent += OnCameraConnectedChange;
                        PropertyModel.PropertyChangeEvent += OnPropertyChanged;
                        PropertyModel.MessageEvent += OnMessageReceived;

                        // The property ids of the selected set are set before Open(true), in the
                        // same order SetupPropertyModel uses when it reloads after a set change.
                        // Close later sets the shared expansion state back to null.
                        PropertyModel.ShowInfoButton = false;
                        PropertyModel.SetExpandedGroups(_cameraSettingsSet.DefaultExpandedGroupList);
                        PropertyModel.SetSharedExpansionState(_cameraSettingsSet);
                        PropertyModel.SetPropertyIds(_cameraSettingsSet.SelectedPropertySet);
                        PropertyModel.Open(true);

                        // First refresh after opening: reads the unsaved count, handles any
                        // pending camera message and colours the indicator from the current ready
                        // state.
                        UpdateUnsavedImages();
                        OnMessageReceived();
                        OnReadyForCaptureChanged(_cameraProxy.IsReadyForCapture);

                        // The clock is synced on every open. A failure is only logged and does not
                        // stop the open.
                        SyncTimeToPC();
                        _isOpen = true;
                        // IsConnected reads the proxy live, so this notification makes bindings
                        // read it again now that the models exist.
                        NotifyOfPropertyChange(() => IsConnected);
                    });
                }
            }
            finally
            {
                _isOpening = false;
                StatusBar.Completed(statusId, null);
                IsIndicatorFlashing = false;
            }
        }

        /// <summary>
        /// Clears _isOpen first, then unhooks and drops both child models. It is also called from
        /// the availability, disconnect and Dispose paths, so the brush, counter and alarm reset
        /// runs through Execute.OnUIThread. When both models are already null, only that reset
        /// happens.
        /// </summary>
        public void Close()
        {
            _isOpen = false;
            if (ImageModel != null)
            {
                ImageModel.ImageReceivedEvent -= OnImageReceived;
                _captureManager.ImageReceived -= OnCaptureImageReceived;
                ImageModel.Dispose();
                ImageModel = null;
            }
            if (PropertyModel != null)
            {
                PropertyModel.ConnectedEvent -= OnCameraConnectedChange;
                PropertyModel.PropertyChangeEvent -= OnPropertyChanged;

                PropertyModel?.Close(true);
                PropertyModel.SetSharedExpansionState(null);
                PropertyModel = null;
            }
            Execute.OnUIThread(() =>
            {
                IndicatorBrush = _redBrush;
                // The not-ready counter starts again from zero for the next open.
                _notReadyCount = 0;
                ClearAlarms();
            });
        }

        /// <summary>
        /// The finalizer passes false, so Close is not called and no proxy handlers are removed;
        /// only the disposed flag is set.
        /// </summary>
        ~AerialCameraViewModel()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Closes if open or opening, then removes the four proxy handlers added in the
        /// constructor. Repeated calls return at the _disposed check.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            if (disposing)
            {
                if (_isOpen || _isOpening)
                {
                    Close();
                }
                _cameraProxy.ChangedEvent -= OnCameraProxyChanged;
                _cameraProxy.ConnectedEvent -= OnCameraConnected;
                _cameraProxy.DisconnectedEvent -= OnCameraDisconnected;
                _cameraProxy.ReadyForCaptureChanged -= OnReadyForCaptureChanged;
            }
            _disposed = true;
        }

        /// <summary>
        /// Refreshes the tab title from the proxy's NiceName, then informs the owner through
        /// _onProxyChanged.
        /// </summary>
        private void OnCameraProxyChanged()
        {
            Name = _cameraProxy.NiceName;
            _onProxyChanged(this);
        }

        /// <summary>
        /// Available, expected and not open or opening: it opens unless the user toggled manually,
        /// in which case it does nothing. Unavailable, or available but not expected: it clears the
        /// manual flag and closes, so the next availability opens automatically again.
        /// </summary>
        public void OnCameraAvailableChange(bool isAvailable)
        {
            Logger.LogDebug($"{_cameraProxy.GetId()} Available: {_cameraProxy.Available} ({isAvailable}) Connected: {_cameraProxy.Connected}");

            if (isAvailable && _cameraProxy.IsExpected)
            {
                if (_isOpen || _isOpening)
                {
                    Logger.LogDebug($"{_cameraProxy.GetId()} Available while opening");
                    return;
                }

                if (!_isManuallyOpenClosed)
                {
                    Open();
                    return;
                }
            }
            else
            {
                _isManuallyOpenClosed = false;
                Close();
            }
        }

        // Handle camera reconnection - refresh model when camera disconnects/reconnects.
        private void OnCameraConnected()
        {
            Logger.LogDebug($"{_cameraProxy.GetId()} Camera connected - reconnection detected");
            // Refresh the model to ensure all properties are current
            NotifyConnectionStateChanged();
            // If camera was previously open, try to re-open it
            if (_cameraProxy.IsExpected && !_isOpen && !_isOpening && !_isManuallyOpenClosed)
            {
                // Uses the same manual-toggle rule as OnCameraAvailableChange, so a camera the
                // user closed stays closed after reconnecting.
                Logger.LogDebug($"{_cameraProxy.GetId()} Auto-opening camera on reconnection");
                Open();
            }
        }

        private void OnCameraDisconnected()
        {
            // The connection state and menu items are updated even when nothing was open. Close
            // runs only if an open exists or is in progress.
            Logger.LogDebug($"{_cameraProxy.GetId()} Camera disconnected");
            // Notify UI of connection state change
            NotifyConnectionStateChanged();
            // Close camera UI if camera was physically disconnected
            if (_isOpen || _isOpening)
            {
                Close();
            }
        }

        /// <summary>
        /// Runs through Execute.OnUIThread because the menu items are WPF controls and this is
        /// called from proxy events. Items follow the proxy's live Connected value.
        /// </summary>
        private void NotifyConnectionStateChanged()
        {
            Execute.OnUIThread(() =>
            {
                NotifyOfPropertyChange(() => IsConnected);
                // Update menu enabled state
                foreach (var item in _cameraMenuList)
                {
                    item.IsEnabled = IsConnected;
                }
            });
        }

        /// <summary>
        /// Handles connection reports from the property browser. Connected shows green when ready
        /// for capture and yellow otherwise; disconnected shows red. Unlike
        /// NotifyConnectionStateChanged, the menu follows the reported flag, not the proxy, and the
        /// change is re-raised through CameraConnectedEvent.
        /// </summary>
        private void OnCameraConnectedChange(bool isConnected)
        {
            Logger.LogInformation($"{_cameraProxy.GetId()} Connected={isConnected}");
            Execute.OnUIThread(() =>
            {
                if (isConnected)
                {
                    IndicatorBrush = _cameraProxy.IsReadyForCapture ? _greenBrush : _yellowBrush;
                }
                else
                {
                    IndicatorBrush = _redBrush;
                }
                NotifyOfPropertyChange(() => IsConnected);
                CameraConnectedEvent?.Invoke(_cameraProxy, isConnected);
                // Update menu enabled state
                foreach (var item in _cameraMenuList)
                {
                    item.IsEnabled = isConnected;
                }
            });
        }

        /// <summary>
        /// Writes the PC's local time at minute precision in the format yyyy-MM-dd HH:mm, so a time
        /// of 14:05:59 is sent as 14:05 after the date. Failures and exceptions are only logged.
        /// </summary>
        private void SyncTimeToPC()
        {
            try
            {
                string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm");
                string oldValue = time;
                if (SetStringProperty(PropIdCameraTime, ref oldValue))
                {
                    Logger.LogInformation("Successfully set the camera time to " + time);
                }
                else
                {
                    Logger.LogWarning("Unable to set time in camera");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Unable to set time on camera. Exception: " + ex.Message);
            }
        }

        /// <summary>
        /// Reads the property, replaces its string value and writes it back. On success, value is
        /// swapped for the camera's previous string, or keeps the written string if the camera had
        /// none. Returns false when the property is missing or any call throws; value is unchanged
        /// in those cases.
        /// </summary>
        private bool SetStringProperty(uint propertyId, ref string value)
        {
            try
            {
                PropertyValue propertyValue = _cameraProxy.Camera.Property(propertyId);
                if (propertyValue != null)
                {
                    string? oldValue = value;
                    if (propertyValue.StringValue != null)
                    {
                        oldValue = propertyValue.StringValue;
                    }
                    propertyValue.StringValue = value;
                    _cameraProxy.Camera.SetProperty(propertyId, propertyValue);
                    value = oldValue;
                }
                else
                {
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Copies the camera's string into value when there is one. A property with a null string
        /// returns true and leaves value as it was; a missing property or an exception returns
        /// false.
        /// </summary>
        private bool GetStringProperty(uint propertyId, ref string value)
        {
            try
            {
                PropertyValue? propertyValue = _cameraProxy.Camera.Property(propertyId);
                if (propertyValue != null)
                {
                    if (propertyValue.StringValue != null)
                    {
                        value = propertyValue.StringValue;
                    }
                }
                else
                {
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private void OnImageReceived(CameraImageViewModel model, CameraProxy proxy, string fullPath)
        {
            ImageReceivedEvent?.Invoke(model, proxy, fullPath);
        }

        private void OnCaptureImageReceived(CaptureImageReceivedEventArgs args)
        {
            // Update last capture time from CaptureManager events
            // This enables real-time sync without checking property mode
            if (args.CameraId != _cameraProxy.GetId())
            {
                // Events from other cameras are dropped by comparing the event's camera id with
                // this proxy's id.
                return;
            }

            Logger.LogDebug($"AerialCameraViewModel received image: Camera={args.CameraId}, Sequence={args.SequenceNumber}, Time={args.CaptureTime:HH:mm:ss.fff}");
            UpdateLastCaptureTime(args.CaptureTime);
        }

        /// <summary>
        /// Writes the capture time to the debug log at millisecond resolution.
        /// </summary>
        private void UpdateLastCaptureTime(DateTime captureTime)
        {
            Logger.LogDebug($"AerialCameraViewModel: Updated capture time for {_cameraProxy.Name} to {captureTime:HH:mm:ss.fff}");
        }

        /// <summary>
        /// Writes the acknowledge switch directly, the same step that OnMessageReceived schedules
        /// after each message.
        /// </summary>
        public void OnTest()
        {
            AcknowledgeMessage();
        }

        /// <summary>
        /// Builds a switch value of 1 and writes it to the acknowledge property through a temporary
        /// PropertyModel.
        /// </summary>
        private void AcknowledgeMessage()
        {
            PropertyModel ackProperty = new PropertyModel(_cameraProxy.Camera, PropIdAckMessage, null, true, true);
            PropertyValue ackValue = new PropertyValue(PropertyType.Switch);
            ackValue.IntValue = 1;
            ackProperty.WriteProperty(ackValue);
        }

        /// <summary>
        /// Reads the message from the given property id, which defaults to PropIdMessages when
        /// called without an argument, as OpenCamera does. Empty or null messages are ignored. A
        /// non-empty message is acknowledged 50 ms later on a task continuation. During a firmware
        /// update it is either dropped as expected or shown on the bar and kept for the popup;
        /// otherwise it becomes a CameraMessage alarm.
        /// </summary>
        private void OnMessageReceived(uint propertyId = PropIdMessages)
        {
            PropertyModel pm = new PropertyModel(_cameraProxy.Camera, propertyId, null, true, true);
            string message = pm.PropertyValue.StringValue;
            if (!string.IsNullOrEmpty(message))
            {
                // Any time the camera delivers a message we also want to acknowledge it so the
                // next message is promptly delivered, giving us the chance to react immediately.
                Task.Delay(50).ContinueWith(_ => AcknowledgeMessage());

                if (_firmwareUpdateInProgress)
                {
                    // While a firmware update is in flight the camera reports its progress via
                    // these messages - surface them on the progress bar instead of raising an alarm.
                    if (IsExpectedDuringFirmwareUpdate(message))
                    {
                        Logger.LogDebug("Suppressed expected camera message during firmware update: " + message);
                        // Returning here also skips the status bar line below, so expected
                        // firmware messages are only written to the debug log.
                        return;
                    }
                    _firmwareCameraMessages.Add(message);
                    // Keeps the bar's current percentage and replaces only its text.
                    _firmwareProgressBar?.SetTextAndProgress(message, _firmwareProgressBar.GetProgress());
                }
                else
                {
                    _cameraProxy.AlarmList.AddAlarm(AlarmId.CameraMessage, false, message);
                }

                StatusBar.Status("Message from camera " + Name + ": " + message);
            }
        }

        /// <summary>
        /// Case-insensitive substring match against the expected list, so "Global Shutter
        /// calibrating" matches "global shutter".
        /// </summary>
        private static bool IsExpectedDuringFirmwareUpdate(string message)
        {
            foreach (string expected in _expectedFirmwareUpdateMessages)
            {
                if (message.Contains(expected, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Green when ready, yellow otherwise. Assigned through Execute.OnUIThread because this
        /// also handles the proxy's ReadyForCaptureChanged event.
        /// </summary>
        private void OnReadyForCaptureChanged(bool isReady) 
        {
            Execute.OnUIThread(() => {
                IndicatorBrush = isReady ? _greenBrush : _yellowBrush; ;
            });
        }

        /// <summary>
        /// The capture is passed on whether or not the camera is ready. Not being ready only raises
        /// a non-unique CameraNotReady alarm and increments the counter.
        /// </summary>
        public void OnCapture()
        {
            ImageModel?.OnCapture();

            if (!_cameraProxy.IsReadyForCapture)
            {
                _notReadyCount++;
                AddAlarm(InSight.Camera.Alarms.AlarmId.CameraNotReady, false);
            }
        }

        /// <summary>
        /// Unlike OnCapture, auto exposure is not started when the camera is not ready; an alarm is
        /// raised instead.
        /// </summary>
        public void OnAutoExposure()
        {
            if (_cameraProxy.IsReadyForCapture)
            {
                ImageModel?.OnAutoExposure();
            }
            else
            {
                _notReadyCount++;
                AddAlarm(InSight.Camera.Alarms.AlarmId.CameraNotReady, false);
            }
        }

        /// <summary>
        /// Every change is forwarded to listeners even while disconnected. The unsaved-image count
        /// is read again only when connected and the id matches.
        /// </summary>
        private void OnPropertyChanged(uint propertyId)
        {
            PropertyChangedEvent?.Invoke(_cameraProxy, propertyId);

            if (!_cameraProxy.Connected)
            {
                return;
            }

            if (propertyId == PropIdUnsavedCaptureCount)
            {
                UpdateUnsavedImages();
            }
        }

        /// <summary>
        /// True only for a connected camera whose ready property reads exactly
        /// ReadyForSnapshotReady.
        /// </summary>
        private bool GetIsReadyForCapture()
        {
            if (!_cameraProxy.Connected)
            {
                return false;
            }
            PropertyValue? pValue = _cameraProxy.Camera.Property(PropIdReadyForSnapshot);
            if (pValue != null)
            {
                if (pValue.IntValue == ReadyForSnapshotReady)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// A missing property or a null value leaves the displayed count unchanged. The nullable
        /// value is cast to long and then to int, and the property is assigned on the UI thread for
        /// binding.
        /// </summary>
        private void UpdateUnsavedImages()
        {
            PropertyValue? value = _cameraProxy.Camera.Property(PropIdUnsavedCaptureCount);
            if (value != null)
            {
                if (value.IntValue != null)
                {
                    Execute.OnUIThread(() => NoOfUnsavedImages = (int)(long)value.IntValue);
                }
            }
        }

        /// <summary>
        /// The set name is announced first so the selector updates even when no property browser
        /// exists. Otherwise the browser is closed, given the new ids and reopened under a busy
        /// cursor, which a dispatcher call at ApplicationIdle priority then disposes.
        /// </summary>
        private void SetupPropertyModel()
        {
            NotifyOfPropertyChange(() => SelectedPropertySet);
            if (PropertyModel == null)
            {
                return;
            }
            PropertyModel.Close(true);
            PropertyModel.SetPropertyIds(_cameraSettingsSet.SelectedPropertySet);
            UiBusyCursor? uiBusyCursor = null;
            System.Windows.Application.Current.Dispatcher.Invoke(() => uiBusyCursor = new UiBusyCursor());
            PropertyModel.Open(true);
            System.Windows.Application.Current.Dispatcher.Invoke(() => uiBusyCursor?.Dispose(), System.Windows.Threading.DispatcherPriority.ApplicationIdle);
        }

        public List<string> PropertySets => _cameraSettingsSet.SetNames;

        public string SelectedPropertySet
        {
            get => _cameraSettingsSet.SelectedSetName;
            set
            {
                // An unknown name falls back to index 0, the first set. The browser is rebuilt
                // only when SetSelectedIndex returns true.
                int index = _cameraSettingsSet.SetNames.IndexOf(value);
                if (index == -1)
                {
                    index = 0;
                }

                if (_cameraSettingsSet.SetSelectedIndex(index))
                {
                    SetupPropertyModel();
                }
            }
        }

        /// <summary>
        /// Reads the proxy live, so bindings only see a change when NotifyOfPropertyChange is
        /// raised for this property.
        /// </summary>
        public bool IsConnected => _cameraProxy.Connected;

        public CameraProxy CameraProxy => _cameraProxy;
        #region Translation
        /// <summary>
        /// Looked up from the Camera section of the localised strings each time it is read.
        /// </summary>
        public string ShowSettingsLabel => Strings.Lookup("Camera", "Settings:");
        #endregion
    }
}
