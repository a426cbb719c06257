/*
 * Represents one camera, identified by USB serial number or IP address, and manages its
 * connection, capture and focus state. The IsExpected and Available flags decide when DoConnect
 * opens the SDK camera and when Disconnect closes it. A successful open starts the image receiver
 * thread and preview queue, then a property notification thread whose callbacks update
 * ready-for-capture, hardware-trigger and focus state. Camera setup and focus discovery then run
 * on a worker task. The nice name and capture folder live in a settings event group, and their
 * changes reach HandleDataEvent through a dispatcher. State changes are broadcast through
 * ChangedEvent, with separate events for connection, readiness and received images.
 */
namespace InSight.Camera
{
    using Caliburn.Micro;
    using InSight.Camera.Alarms;
    using InSight.Camera.Services;
    using InSight.Camera.Threads;
    using InSight.CaptureManagement;
    using InSight.Definitions;
    using InSight.EventGroups;
    using InSight.UiStatusBar;
    using P1;
    using P1.CameraSdk;
    using P1Infrastructure.DataEvents;
    using P1Infrastructure.DataEventStorage;
    using P1Infrastructure.Logging;
    using P1WindowsFoundation.UiMessageBox;
    using System;
    using System.IO;
    using System.Threading.Tasks;

    /// <summary>
    /// Wraps the state and functionality for individual cameras.
    /// </summary>
    public class CameraProxy : IDataEventHandler
    {
        /// <summary>
        /// The integer values of these members are passed as client ids when subscribing to the
        /// settings group. HandleDataEvent switches on the same values to tell the two
        /// notifications apart.
        /// </summary>
        private enum EventId
        {
            kNiceNameChanged,
            kImageFolderChanged,
        }

        /// <summary>
        /// These are the integer values written to and read from the ForwardHwTrigger property. On
        /// reading, any value other than On counts as disabled.
        /// </summary>
        private const int Off = 1;
        private const int On = 2;

        private string _name;
        private string _serialNo;
        private bool _isUsb;
        private bool _expected;
        private bool _connected;
        private bool _available;
        private bool _isHwTriggeringSupported;
        private bool _isHwTriggeringEnabled;
        private bool _isReadyForCapture;
        private bool _isFocusControlSupported;
        /// <summary>
        /// The focus fields below are filled by SetupFocusControl and RefreshFocusState.
        /// ResetFocusState sets all of them back to zero.
        /// </summary>
        private int _minEncoderTarget;
        private int _maxEncoderTarget;
        private double _minTargetDistance;
        private double _maxTargetDistance;
        private double _distanceTarget;
        private double _distanceCurrent;
        private int _encoderTarget;
        private int _encoderCurrent;
        /// <summary>
        /// This holds the encoder target minus the current encoder position. It is zero when the
        /// motor has reached its target.
        /// </summary>
        private int _targetDifference;
        private CameraManager _cameraManager;
        private readonly CameraSetupService? _cameraSetupService;
        private readonly FocusControlService? _focusControlService;
        private CameraImageReceiverThread _imageReceiverThread;
        private CameraPropertyNotificationThread _propertyNotificationThread;
        private ImagePreviewQueue _imagePreviewQueue;
        private CameraSettingsEventGroup _camerasSettingsEventGroup;
        /// <summary>
        /// This is the key of the "USB 2" connection alarm, and zero means no such alarm is active.
        /// It lets the alarm be added only once and removed later.
        /// </summary>
        private int _connectionAlarmKey;
        private string _connection = string.Empty;
        /// <summary>
        /// This keeps the last sequence id given to SetCaptureSequenceId, so it can still be read
        /// when no receiver thread context exists.
        /// </summary>
        private Guid _currentCaptureSequenceId = Guid.Empty;

        public event Action? ChangedEvent;
        public event Action<object>? ImageReceivedEvent;
        public event Action? ConnectedEvent;
        public event Action? DisconnectedEvent;
        public event Action<bool>? ReadyForCaptureChanged;

        /// <summary>
        /// Forwards to the property notification thread, so callers can watch further camera
        /// properties. The callback receives the id of the property that changed.
        /// </summary>
        public void SubscribeToProperty(uint propertyId, Action<uint> callback)
        {
            _propertyNotificationThread.Subscribe(propertyId, callback);
        }
        public void UnsubscribeFromProperty(uint propertyId, Action<uint> callback)
        {
            _propertyNotificationThread.Unsubscribe(propertyId, callback);
        }
        public AlarmList AlarmList;

        public CameraProxy(AlarmManager alarmManager, CaptureManager captureManager,
                           CameraSetupService? cameraSetupService, FocusControlService? focusControlService, DataEventStorage cameraSettingsStorage, string cameraSettingsStorageGroup, string serialNo, string ipAddress, string? name = null)
        {
            // IsUsb, SerialNo and IpAddress must be set before GetId is called below. The settings
            // group is keyed by that id, and the key is fixed from this point on.
            SerialNo = serialNo;
            IpAddress = ipAddress;
            _cameraSetupService = cameraSetupService;
            _focusControlService = focusControlService;
            // An empty or null IP address marks a USB camera. Any other value marks a network
            // camera that is opened by address.
            if (string.IsNullOrEmpty(ipAddress))
            {
                IsUsb = true;
            }
            else
            {
                IsUsb = false;
            }
            // Name has to be set before the threads are created, because their names are built
            // from it, for example "ImageRecvThread_ABC123".
            Name = name ?? serialNo;
            AlarmList = alarmManager.CreateAlarmList(this);
            _cameraManager = captureManager.CameraManager;

            // The dispatcher is bound to the constructing thread's CurrentDispatcher. Settings
            // change notifications are therefore delivered to HandleDataEvent on that thread at
            // Normal priority.
            var dataEventDispatcher = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher, System.Windows.Threading.DispatcherPriority.Normal);
            _camerasSettingsEventGroup = new CameraSettingsEventGroup(GetId(), cameraSettingsStorage, cameraSettingsStorageGroup);
            _camerasSettingsEventGroup.NiceName.Subscribe(dataEventDispatcher, (int)EventId.kNiceNameChanged);
            _camerasSettingsEventGroup.CaptureFolder.Subscribe(dataEventDispatcher, (int)EventId.kImageFolderChanged);

            _imageReceiverThread = new CameraImageReceiverThread("ImageRecvThread_" + Name, this, captureManager);
            Logger.LogDebug($"CameraProxy {Name}: Created image receiver thread");
            _propertyNotificationThread = new CameraPropertyNotificationThread("PropertyNotif_" + Name);
            // ReadyForCapture is watched from the start. The focus and hardware-trigger properties
            // are subscribed only once their support is known.
            _propertyNotificationThread.Subscribe((uint)CameraProperty.ReadyForCapture, OnReadyForCaptureChanged);
            _imagePreviewQueue = new ImagePreviewQueue(GetId());
            Logger.LogDebug($"CameraProxy {Name}: Created image preview queue");
            Logger.LogDebug($"CameraProxy created {Name} {SerialNo} {IpAddress}");
        }

        /// <summary>
        ///  CameraSettingsEventGroup change notification
        /// </summary>
        /// <param name="clientId"></param>
        /// <param name="dataEvent"></param>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            // The clientId is the EventId value given at Subscribe. Any other id only raises
            // ChangedEvent.
            switch (clientId)
            {
            case (int)EventId.kNiceNameChanged:
                // The value is read back from the group and passed to the NiceName setter. The
                // setter raises ChangedEvent only if the stored data differs.
                NiceName = _camerasSettingsEventGroup.NiceName.Data;
                break;

            case (int)EventId.kImageFolderChanged:
                UpdateImageDirectory();
                break;

            default:
                ChangedEvent?.Invoke();
                break;
            }
        }

        private void UpdateImageDirectory()
        {
            string captureFolder = _camerasSettingsEventGroup.CaptureFolder.Data;
            // A folder that does not exist is logged and ignored. The receiver thread keeps its
            // previous folder and no ChangedEvent is raised.
            if (!Directory.Exists(captureFolder))
            {
                Logger.LogWarning($"CameraProxy {Name}: ImageDirectory does not exist: {captureFolder}");
                return;
            }

            // The receiver thread is restarted only when SetImageFolder returns true.
            if (_imageReceiverThread.SetImageFolder(captureFolder))
            {
                StartImageReceiverThread();
            }
            ChangedEvent?.Invoke();
        }

        /// <summary>
        /// Unlike DoConnect, this wrapper tells the user about a failed open. The popup is
        /// marshalled to the UI thread, so this can be called from any thread.
        /// </summary>
        private bool Connect()
        {
            if (!Available)
            {
                return false;
            }

            if (DoConnect())
            {
                return true;
            }

            Execute.OnUIThread(() =>
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, "Camera " + Name, "Unable to open camera", null, true);
            });
            return false;
        }

        private bool DoConnect()
        {
            // The loop body runs at most once, because tryAgain is cleared at its start and never
            // set again. An SdkException's continue re-checks the loop condition, leaves the loop,
            // and ends in the final return false.
            bool tryAgain = true;
            string bufferFolder = null;
            // A value of -1 means no status bar operation has been started. The catch blocks
            // complete the status entry only when Start actually ran.
            int hnd = -1;
            while (tryAgain)
            {
                tryAgain = false;
                try
                {
                    if (!Available)
                    {
                        return false;
                    }

                    // An already open camera counts as connected. A stale object that is closed is
                    // disposed, so a fresh one can be opened in its place.
                    if (Camera != null)
                    {
                        if (Camera.IsOpen())
                        {
                            return true;
                        }
                        else
                        {
                            Camera.Dispose();
                            Camera = null;
                        }
                    }

                    if (IsUsb)
                    {
                        hnd = StatusBar.Start("OpenUSBCamera", 10);
                        // The buffer folder is passed as null.
                        Camera = P1.CameraSdk.Camera.OpenUsbCamera(SerialNo, bufferFolder);
                        StatusBar.Done(hnd);
                    }
                    else
                    {
                        hnd = StatusBar.Start("OpenIpCamera", 10);
                        Camera = P1.CameraSdk.Camera.OpenIpCamera(IpAddress, bufferFolder);
                        StatusBar.Done(hnd);
                    }

                    if (Camera != null && Camera.IsOpen())
                    {
                        // Do some setup
                        _cameraSetupService?.PrepareCameraProperties(this);
                        Connected = true;
                        // The receiver thread starts only if ImageDirectory exists; otherwise a
                        // warning is logged and the connection still succeeds.
                        StartImageReceiverThread();

                        // Start property notification thread before camera setup
                        bool success = _propertyNotificationThread.Start(Camera);
                        if (!success)
                        {
                            Logger.LogWarning($"CameraProxy {Name}: Property notification thread did not start");
                        }
                        // The property is read once right away, so IsReadyForCapture reflects the
                        // camera before any notification arrives.
                        OnReadyForCaptureChanged((uint)CameraProperty.ReadyForCapture);

                        // Start camera setup after property thread, SetupAndCheckCamera may wait for images to arrive.
                        if (success)
                        {
                            StartCameraSetup();
                        }

                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (SdkException sdkEx)
                {
                    Logger.LogInformation($"Exception from camera SDK: errorCode: {sdkEx.ErrorCode} ErrorMessage: {sdkEx.ErrorMessage}");
                    if (hnd != -1)
                    {
                        StatusBar.Completed(hnd, sdkEx.ErrorMessage);
                    }
                    continue;
                }
                catch (Exception ex)
                {
                    Logger.LogInformation("Exception: ErrorMessage: " + ex.Message);
                    if (hnd != -1)
                    {
                        StatusBar.Completed(hnd, ex.Message);
                    }
                    return false;
                }
            }

            return false;
        }

        private void StartCameraSetup()
        {
            if (_cameraSetupService == null)
            {
                return;
            }

            // Setup runs on a thread-pool task, so DoConnect returns without waiting. Any
            // exception from setup or focus discovery is logged and not rethrown.
            Task.Run(() =>
            {
                try
                {
                    _cameraSetupService.SetupAndCheckCamera(this);
                    SetupFocusControl();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"CameraProxy {Name}: Camera setup failed. Exception: {ex.Message}");
                }
            });
        }
        /// <summary>
        /// This runs on the setup task after SetupAndCheckCamera. If no focus service exists, or
        /// the camera reports no focus support, all focus values are reset to zero.
        /// </summary>
        private void SetupFocusControl()
        {
            if (_focusControlService == null)
            {
                ResetFocusState();
                return;
            }

            _isFocusControlSupported = _focusControlService.IsAvailable(this);
            if (!_isFocusControlSupported)
            {
                ResetFocusState();
                return;
            }

            // All four focus properties share one handler. A change to any of them re-reads the
            // complete focus state.
            _propertyNotificationThread.Subscribe((uint)CameraProperty.Focus_Target_Encoder, OnFocusChanged);
            _propertyNotificationThread.Subscribe((uint)CameraProperty.Focus_Current_Encoder, OnFocusChanged);
            _propertyNotificationThread.Subscribe((uint)CameraProperty.Focus_Target_Distance, OnFocusChanged);
            _propertyNotificationThread.Subscribe((uint)CameraProperty.Focus_Current_Distance, OnFocusChanged);

            var targetEncoderRange = _focusControlService.GetMinMaxTargetEncoder(this);
            // The target distance limits are taken from the range of the current distance.
            var currentDistanceRange = _focusControlService.GetMinMaxCurrentDistance(this);

            _minEncoderTarget = (int)targetEncoderRange.Min;
            _maxEncoderTarget = (int)targetEncoderRange.Max;
            _minTargetDistance = currentDistanceRange.Min;
            _maxTargetDistance = currentDistanceRange.Max;

            RefreshFocusState();
            ChangedEvent?.Invoke();
        }

        /// <summary>
        /// The request is clamped into the discovered encoder range. For example, with a range of
        /// 0..1000, a target of 1200 becomes 1000. Local state changes only if the service accepts
        /// the value and it differs from the stored target.
        /// </summary>
        private void SetEncoderTarget(int target)
        {
            if (!_isFocusControlSupported || _focusControlService == null)
            {
                return;
            }

            int clamped = Math.Clamp(target, _minEncoderTarget, _maxEncoderTarget);
            if (_focusControlService.SetEncoderTarget(this, (uint)clamped))
            {
                if (_encoderTarget != clamped)
                {
                    _encoderTarget = clamped;
                    // For example, a target of 1000 with the encoder currently at 950 gives a
                    // difference of 50.
                    _targetDifference = _encoderTarget - _encoderCurrent;
                    ChangedEvent?.Invoke();
                }
            }
        }

        /// <summary>
        /// All four values are read from the service first. The difference is computed from the
        /// fresh readings, and ChangedEvent is raised at most once, however many fields changed.
        /// </summary>
        private void RefreshFocusState()
        {
            if (!_isFocusControlSupported || _focusControlService == null)
            {
                return;
            }

            double distanceTarget = _focusControlService.GetDistanceTarget(this);
            int encoderTarget = (int)_focusControlService.GetEncoderTarget(this);
            int encoderCurrent = _focusControlService.GetEncoderCurrent(this);
            double distanceCurrent = _focusControlService.GetDistanceCurrent(this);
            int targetDifference = encoderTarget - encoderCurrent;

            bool stateChanged = false;
            // Because double.Epsilon is the smallest positive double, this treats any nonzero
            // difference as a change.
            if (Math.Abs(_distanceTarget - distanceTarget) > double.Epsilon)
            {
                _distanceTarget = distanceTarget;
                stateChanged = true;
            }

            if (_encoderTarget != encoderTarget)
            {
                _encoderTarget = encoderTarget;
                stateChanged = true;
            }

            if (_encoderCurrent != encoderCurrent)
            {
                _encoderCurrent = encoderCurrent;
                stateChanged = true;
            }

            if (Math.Abs(_distanceCurrent - distanceCurrent) > double.Epsilon)
            {
                _distanceCurrent = distanceCurrent;
                stateChanged = true;
            }

            if (_targetDifference != targetDifference)
            {
                _targetDifference = targetDifference;
                stateChanged = true;
            }

            if (stateChanged)
            {
                ChangedEvent?.Invoke();
            }
        }

        private void ResetFocusState()
        {
            // The snapshot is taken before clearing. This way ChangedEvent fires only when
            // something was actually non-zero, and repeated resets stay silent.
            bool hadValues = _isFocusControlSupported
                            || _minEncoderTarget != 0
                            || _maxEncoderTarget != 0
                            || Math.Abs(_minTargetDistance) > double.Epsilon
                            || Math.Abs(_maxTargetDistance) > double.Epsilon
                            || Math.Abs(_distanceTarget) > double.Epsilon
                            || Math.Abs(_distanceCurrent) > double.Epsilon
                            || _encoderTarget != 0
                            || _encoderCurrent != 0
                            || _targetDifference != 0;

            _isFocusControlSupported = false;
            _minEncoderTarget = 0;
            _maxEncoderTarget = 0;
            _minTargetDistance = 0;
            _maxTargetDistance = 0;
            _distanceTarget = 0;
            _distanceCurrent = 0;
            _encoderTarget = 0;
            _encoderCurrent = 0;
            _targetDifference = 0;

            if (hadValues)
            {
                ChangedEvent?.Invoke();
            }
        }

        /// <summary>
        /// Nothing is done unless a camera object exists; notifications are stopped before the
        /// camera is closed so no callback reads a closed camera.
        /// </summary>
        private void Disconnect()
        {
            if (Camera != null)
            {
                // The notification and receiver threads are stopped first. Then the camera is
                // closed if open, disposed and cleared, and the derived state is reset.
                _propertyNotificationThread.Stop();
                StopImageReceiverThread();
                if (Camera.IsOpen())
                {
                    Camera.Close();
                }
                Camera.Dispose();
                Camera = null;
                // Readiness is cleared before Connected goes false. This way
                // ReadyForCaptureChanged subscribers see false before DisconnectedEvent fires.
                IsReadyForCapture = false;
                Connected = false;
                IsHwTriggeringSupported = false;
                ResetFocusState();
            }
        }

        private void CheckForConnectionAlarm()
        {
            // The alarm is raised only for a USB camera whose Connection reads exactly "USB 2".
            // For anything else, an existing alarm is removed and the key is reset to zero.
            if (IsUsb && Connection == "USB 2")
            {
                if (_connectionAlarmKey == 0)
                {
                    _connectionAlarmKey = AlarmList.AddAlarm(AlarmId.Usb2Connection).Key;
                }
            }
            else if (_connectionAlarmKey != 0)
            {
                AlarmList.RemoveAlarm(_connectionAlarmKey);
                _connectionAlarmKey = 0;
            }
        }

        /// <summary>
        /// Close camera connection, called on application exit.
        /// </summary>
        public void Terminate()
        {
            Disconnect();
        }

        #region CameraProxy TCap Image Receiver Thread

        private void StartImageReceiverThread()
        {
            // The receiver thread and preview queue start only when the capture folder exists.
            // Otherwise a warning is logged and neither starts.
            if (Directory.Exists(ImageDirectory))
            {
                _imageReceiverThread?.Start(Camera, ImageDirectory, Id);
                _imagePreviewQueue?.Start();
            }
            else
            {
                Logger.LogWarning($"Unable to start image receiver thread: Image directory {ImageDirectory} does not exist.");
            }
        }

        private void StopImageReceiverThread()
        {
            if (_imageReceiverThread != null)
            {
                _imageReceiverThread.Stop();
            }
            _imagePreviewQueue?.Stop();
        }
        #endregion

        #region CameraProxy Public API

        /// <summary>
        /// Start an image capture for this camera.
        /// </summary>
        public void StartCapture(Guid sequenceId)
        {
            // A blocked capture returns without triggering and without changing the sequence id.
            if (IsCapturingBlocked)
            {
                return;
            }

            // The sequence id is stored before the trigger, so the receiver thread's context
            // already carries it when the image arrives.
            SetCaptureSequenceId(sequenceId);

            Camera.TriggerCapture(); // asynchronous operation.
        }

        /// <summary>
        /// Sets the capture sequence ID for the current capture context.
        /// </summary>
        /// <param name="sequenceId"></param>
        public void SetCaptureSequenceId(Guid sequenceId)
        {
            _currentCaptureSequenceId = sequenceId;
            if (ImageReceiverThread != null)
            {
                var context = ImageReceiverThread.CurrentCaptureContext;
                // Because the context is a record, the with expression builds a new instance. It
                // copies the other fields and replaces only CaptureSequenceId, and the new
                // instance is then stored back.
                ImageReceiverThread.CurrentCaptureContext = context with { CaptureSequenceId = sequenceId };
            }
        }

        /// <summary>
        /// Gets the capture sequence ID for the current capture context.
        /// </summary>
        public Guid GetCurrentCaptureSequenceId()
        {
            return _currentCaptureSequenceId;
        }

        /// <summary>
        /// Notify subscribers of ImageReceivedEvent
        /// </summary>
        public void NotifyImageReceived(object image)
        {
            try
            {
                // If a subscriber throws, the exception is logged here. As with any multicast
                // delegate, subscribers after the throwing one are not called for that image.
                ImageReceivedEvent?.Invoke(image);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"CameraProxy {Name}: Error in ImageReceivedEvent subscriber: {ex.Message}");
            }
        }

        #endregion CameraProxy Public API

        #region CameraProxy & CameraProxy Public Properties and Members

        /// <summary>
        /// Indicates whether the camera is expected to be connected.
        /// </summary>
        /// <remarks>Setting this connects or disconnects the camera accordingly.</remarks>
        public bool IsExpected
        {
            get => _expected;
            // The setter connects or disconnects only when the new flag disagrees with Connected.
            // A failed connect shows a popup through Connect. ChangedEvent is raised even when the
            // value is unchanged.
            set
            {
                _expected = value;
                if (!_expected && Connected)
                {
                    Disconnect();
                }
                if (_expected && !Connected)
                {
                    Connect();
                }
                ChangedEvent?.Invoke();
            }
        }

        /// <summary>
        /// Indicates that the camera is connected and ready for captures and property exchange.
        /// </summary>
        public bool Connected
        {
            get => _connected;
            set
            {
                // Nothing happens unless the value changes. Going true checks the connection alarm
                // and raises ConnectedEvent; going false removes that alarm and raises
                // DisconnectedEvent. ChangedEvent always fires first.
                if (_connected != value)
                {
                    _connected = value;
                    ChangedEvent?.Invoke();
                    if (value)
                    {
                        CheckForConnectionAlarm();
                        ConnectedEvent?.Invoke();
                    }
                    else
                    {
                        // Clear all connection related alarms if camera disconnected.
                        if (_connectionAlarmKey != 0)
                        {
                            AlarmList.RemoveAlarm(_connectionAlarmKey);
                            _connectionAlarmKey = 0;
                        }
                        DisconnectedEvent?.Invoke();
                    }
                }
            }
        }

        /// <summary>
        /// Indicates that the camera is seen as attached.
        /// </summary>
        public bool Available
        {
            get => _available;
            set
            {
                // Repeated reports of the same availability are ignored. A change to true connects
                // only if the camera is expected, through DoConnect, so no popup is shown on
                // failure. Every other change disconnects.
                if (_available == value)
                {
                    return;
                }
                _available = value;
                if (_available && _expected)
                {
                    DoConnect();
                }
                else
                {
                    Disconnect();
                }
                ChangedEvent?.Invoke();
            }
        }

        /// <summary>
        /// Property representing a connection on the camera (e.g., USB 2 or network speed).
        /// Will be a read-only value from the camera like "USB 2", or "USB 3"; or "1000" or "100". 
        /// </summary>
        public string Connection
        {
            get => _connection;
            set
            {
                // The alarm check runs before the new value is stored.
                CheckForConnectionAlarm();

                if (_connection != value)
                {
                    _connection = value;
                    ChangedEvent?.Invoke();
                }
            }
        }

        /// <summary>
        /// Sets SerialNo if we're not a USB camera.
        /// </summary>
        /// <param name="serialNo"></param>
        public void SetSerialNo(string serialNo)
        {
            // A USB camera's id and settings key are built from its serial number, so changing it
            // is refused. For IP cameras the id uses the address, so the serial number can change
            // freely.
            if (IsUsb)
            {
                Logger.LogWarning($"CameraProxy {Name}: Attempt to set SerialNo for USB camera");
                return;
            }
            SerialNo = serialNo;
        }

        public string DisplayName
        {
            get
            {
                // NiceName already falls back to the serial number. Name is therefore returned
                // only when both the alias and the serial number are empty.
                if (string.IsNullOrEmpty(NiceName))
                {
                    return Name;
                }
                return NiceName;
            }
        }

        // NiceName is a user defined Alias for the camera.
        public string NiceName
        {
            get
            {
                string niceName = _camerasSettingsEventGroup.NiceName.Data;
                if (!string.IsNullOrEmpty(niceName))
                {
                    return niceName;
                }
                return _serialNo;
            }
            set
            {
                // The value is written into the settings group only when it differs, and
                // ChangedEvent is raised in that case.
                if (_camerasSettingsEventGroup.NiceName.Data != value)
                {
                    _camerasSettingsEventGroup.NiceName.Data = value;
                    ChangedEvent?.Invoke();
                }
            }
        }

        // Name is the serial number by default, can be overridden later.
        public string Name
        {
            get => _name;
            set
            {
                if (_name != value)
                {
                    _name = value;
                    ChangedEvent?.Invoke();
                }
            }
        }

        public string SerialNo
        {
            get => _serialNo;
            private set
            {
                if (_serialNo != value)
                {
                    _serialNo = value;
                    ChangedEvent?.Invoke();
                }
            }
        }

        public string IpAddress { get; }

        public bool IsUsb
        {
            get => _isUsb;
            set
            {
                // Changing this flag later changes the result of GetId. The settings group keeps
                // the key it was created with.
                if (_isUsb != value)
                {
                    _isUsb = value;
                    ChangedEvent?.Invoke();
                }
            }
        }

        // Each camera has a unique ID base on connection and SerialNo/IpAddress
        public string Id => GetId();

        /// <summary>
        /// Per camera setting to determine where captured images are saved to.
        /// </summary>
        public string ImageDirectory
        {
            get => _camerasSettingsEventGroup.CaptureFolder.Data;
        }

        /// <summary>
        /// Whether ImageDirectory is valid
        /// </summary>
        public bool IsImageDirectoryReady
        {
            get
            {
                // Each call logs a warning when the folder is unset or missing, so polling this
                // property also repeats those log lines.
                if (string.IsNullOrEmpty(ImageDirectory))
                {
                    Logger.LogWarning($"CameraProxy {Name}: ImageDirectory is not set");
                    return false;
                }
                if (!Directory.Exists(ImageDirectory))
                {
                    Logger.LogWarning($"CameraProxy {Name}: ImageDirectory does not exist: {ImageDirectory}");
                    return false;
                }
                return true;
            }
        }

        public string GetId()
        {
            if (IsUsb)
            {
                return string.Format("USB:" + SerialNo);
            }
            return string.Format("IP:" + IpAddress);
        }

        /// <summary>
        /// Indicates whether capturing is currently blocked.
        /// </summary>
        public bool IsCapturingBlocked
        {
            get
            {
                // Without a receiver thread, capturing reads as not blocked. Writes are dropped in
                // that case.
                if (_imageReceiverThread == null)
                {
                    return false;
                }
                return _imageReceiverThread.IsCapturingBlocked;
            }
            set
            {
                if (_imageReceiverThread != null)
                {
                    _imageReceiverThread.IsCapturingBlocked = value;
                }
            }
        }

        public CameraSettingsEventGroup CameraSettingsEventGroup { get => _camerasSettingsEventGroup; }

        /// <summary>
        /// Get the image receiver thread handling asynchronous image capture and result processing.
        /// </summary>
        public CameraImageReceiverThread ImageReceiverThread => _imageReceiverThread;

        /// <summary>
        /// Get the current capture context containing capture-specific parameters and flags.
        /// </summary>
        public CaptureContext CurrentCaptureContext => _imageReceiverThread?.CurrentCaptureContext ?? CaptureContext.Default;

        /// <summary>
        /// Gets the image preview queue for this camera.
        /// </summary>
        public ImagePreviewQueue ImagePreviewQueue => _imagePreviewQueue;

        /// <summary>
        /// Gets the associated camera instance.
        /// </summary>
        public P1.CameraSdk.Camera Camera { get; private set; }

        /// <summary>
        /// Indicates whether hardware triggering is supported by the currently connected camera.
        /// </summary>
        public bool IsHwTriggeringSupported
        {
            get => _isHwTriggeringSupported;
            set
            {
                // When support changes, the setter subscribes or unsubscribes the ForwardHwTrigger
                // notification. It then re-reads the enabled state, which is forced to false when
                // support is off.
                if (_isHwTriggeringSupported == value)
                {
                    return;
                }
                _isHwTriggeringSupported = value;
                if (value)
                {
                    _propertyNotificationThread.Subscribe((uint)CameraProperty.ForwardHwTrigger, OnForwardHwTriggerChanged);
                }
                else
                {
                    _propertyNotificationThread.Unsubscribe((uint)CameraProperty.ForwardHwTrigger, OnForwardHwTriggerChanged);
                }

                UpdateHwForwardTriggering();
            }
        }

        public void UpdateHwForwardTriggering()
        {
            if (!IsHwTriggeringSupported)
            {
                _isHwTriggeringEnabled = false;
                return;
            }

            // The handler is called directly to pull the camera's current value. The property id
            // argument is not used by it.
            OnForwardHwTriggerChanged((uint)CameraProperty.ForwardHwTrigger);
        }

        private void OnForwardHwTriggerChanged(uint propertyId)
        {
            try
            {
                var camera = Camera;
                // The property is read from a local copy of Camera, so a concurrent disconnect
                // clearing the property cannot cause a null dereference between the check and the
                // read.
                var propValue = camera?.Property((uint)CameraProperty.ForwardHwTrigger);
                if (propValue != null)
                {
                    var newValue = propValue.IntValue == On;
                    if (_isHwTriggeringEnabled != newValue)
                    {
                        _isHwTriggeringEnabled = newValue;
                        ChangedEvent?.Invoke();
                    }
                    Logger.LogDebug($"CameraProxy {Name}: ForwardHwTrigger is now {(_isHwTriggeringEnabled ? "active" : "inactive")}");
                }
                else
                {
                    Logger.LogWarning($"CameraProxy {Name}: ForwardHwTrigger property is null");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"CameraProxy {Name}: Error reading ForwardHwTrigger: {ex.Message}");
            }
        }

        private void SetIsHwTriggeringEnabled(bool value)
        {
            if (_isHwTriggeringEnabled == value)
            {
                return;
            }
            try
            {
                var propValue = Camera.Property((uint)CameraProperty.ForwardHwTrigger);
                // The hardware trigger is switched on at the camera only if hardware
                // synchronization is enabled on the camera manager and the caller asked for it.
                // Otherwise Off is written.
                var isEnabled = _cameraManager.IsHwSynchronizationEnabled && value;
                if (propValue != null)
                {
                    propValue.IntValue = isEnabled ? On : Off;
                    Camera.SetProperty((uint)CameraProperty.ForwardHwTrigger, propValue);
                    _isHwTriggeringEnabled = value;
                    ChangedEvent?.Invoke();
                }
            }
            catch (Exception ex)
            {
                // A failed read or write leaves the stored flag unchanged and raises a camera
                // alarm.
                AlarmList.AddAlarm(AlarmId.CameraMessage, message: "Unable to set Forward Hw Trigger");
                Logger.LogWarning($"Unable to set Forward Hw Trigger. Exception: {ex.Message}");
            }
        }

        /// <summary>
        /// Indicates whether the camera is ready to perform an image capture.
        /// </summary>
        public bool IsReadyForCapture
        {
            get => _isReadyForCapture;
            private set
            {
                // ReadyForCaptureChanged and ChangedEvent fire only on an actual change.
                if (_isReadyForCapture != value)
                {
                    _isReadyForCapture = value;
                    Logger.LogDebug($"CameraProxy {Name}: ReadyForCapture is now {value}");
                    ReadyForCaptureChanged?.Invoke(value);
                    ChangedEvent?.Invoke();
                }
                Logger.LogDebug($"CameraProxy {Name}: ReadyForCapture ignored {value} ({_isReadyForCapture})");
            }
        }

        /// <summary>
        /// Indicates whether hardware triggering is currently enabled by the camera.
        /// </summary>
        public bool IsHwTriggeringEnabled
        {
            get => _isHwTriggeringEnabled;
            set
            {
                SetIsHwTriggeringEnabled(value);
            }
        }

        /// <summary>
        /// Indicates whether focus control is available for this camera.
        /// </summary>
        public bool IsFocusControlSupported => _isFocusControlSupported;

        /// <summary>
        /// Gets the minimum available focus encoder target.
        /// </summary>
        public int MinEncoderTarget => _minEncoderTarget;

        /// <summary>
        /// Gets the maximum available focus encoder target.
        /// </summary>
        public int MaxEncoderTarget => _maxEncoderTarget;

        /// <summary>
        /// Gets the minimum focus distance reported by the camera.
        /// </summary>
        public double MinTargetDistance => _minTargetDistance;

        /// <summary>
        /// Gets the maximum focus distance reported by the camera.
        /// </summary>
        public double MaxTargetDistance => _maxTargetDistance;

        /// <summary>
        /// Gets the optimal focus distance for the current target.
        /// </summary>
        public double DistanceTarget => _distanceTarget;

        /// <summary>
        /// Gets the current focus distance calculated from the motor encoder value.
        /// </summary>
        public double DistanceCurrent => _distanceCurrent;

        /// <summary>
        /// Gets the current encoder position of the focus motor.
        /// </summary>
        public int EncoderCurrent => _encoderCurrent;

        /// <summary>
        /// Gets or sets the encoder target value for the focus motor.
        /// </summary>
        public int EncoderTarget
        {
            get => _encoderTarget;
            set => SetEncoderTarget(value);
        }

        /// <summary>
        /// Gets the difference between the current encoder position and the target value.
        /// </summary>
        public int TargetDifference => _targetDifference;

        /// <summary>
        /// Gets a value indicating whether the focus motor reached the target position.
        /// </summary>
        public bool IsFocusTargetReached => _isFocusControlSupported && _targetDifference == 0;

        /// <summary>
        /// Handles changes to the ReadyForCapture property reported by the camera.
        /// </summary>
        private void OnReadyForCaptureChanged(uint propertyId)
        {
            try
            {
                if (Camera?.Property((uint)CameraProperty.ReadyForCapture) is PropertyValue prop)
                {
                    // An IntValue of 1 means ready and any other value means not ready. If the
                    // camera is gone or returns no property, the flag is left as it was.
                    IsReadyForCapture = prop.IntValue == 1;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"CameraProxy {Name}: Error reading ReadyForCapture: {ex.Message}");
            }
        }

        /// <summary>
        /// This runs for any of the four focus properties. Read errors are logged so that one bad
        /// read does not break the notification callback.
        /// </summary>
        private void OnFocusChanged(uint propertyId)
        {
            try
            {
                RefreshFocusState();
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"CameraProxy {Name}: Error reading Focus: {ex.Message}");
            }
        }

        #endregion CameraProxy Public API
    }
    /// <summary>
    /// This holds per-capture flags for the receiver thread. Most members are init-only, so a
    /// change is made by copying with a with expression. AutoExposureRemainingImages alone can be
    /// changed in place.
    /// </summary>
    public record CaptureContext
    {
        /// <summary>
        /// This is a single shared instance with every flag off and an empty sequence id. Because
        /// it is shared, setting AutoExposureRemainingImages on it affects every holder.
        /// </summary>
        public static CaptureContext Default { get; } = new()
        {
            IsAutoExposure = false,
            IsHwTriggerTest = false,
            CaptureSequenceId = Guid.Empty,
            AutoExposureRemainingImages = 0
        };
        public bool IsAutoExposure { get; init; }
        public int AutoExposureRemainingImages { get; set; }
        public bool IsHwTriggerTest { get; init; }
        public Guid CaptureSequenceId { get; init; }
    }
}
