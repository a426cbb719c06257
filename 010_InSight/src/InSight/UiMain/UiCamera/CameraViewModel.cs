/*
 * Presents the known cameras as a list and switches between that list and the view of a single
 * opened camera. The camera manager's list-changed event rebuilds the list entries and a name
 * summary. Opening a connected camera creates an OpenCameraViewModel, and its connection events
 * switch between two menu groups: camera actions are enabled while connected and list actions
 * while not. The "add captured images" setting is kept in step with the camera event group in both
 * directions. IP cameras are stored as (name, address) pairs in that group and also passed to the
 * camera manager. A firmware upload hands off to a progress routine that closes the camera, tracks
 * the update and reopens the camera on success.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using ProgressBar = InSight.UiMain.UiProgressBar.ProgressBar;
using System.Windows.Input;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera;
using InSight.Camera.Services;
using InSight.CaptureManagement;
using InSight.Definitions;
using InSight.EventGroups;
using InSight.Project;
using InSight.UiMain.UiAerial;
using InSight.UiMain.UiCamera.Dialogs;
using InSight.UiStatusBar;
using IKeyboardHandler = P1WindowsFoundation.KeyboardManager.IPreviewKeyboardHandler;
using InSight.UiMain.UiProgressBar;
using Microsoft.Win32;
using P1.CameraSdk;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;
using KeyList = P1WindowsFoundation.KeyboardManager.KeyList;

namespace InSight.UiMain.UiCamera
{
    class CameraViewModel : MainWindowContents, IDataEventHandler
    {
        public BindableCollection<CameraProxyViewModel> CameraList { get; private set; } = new BindableCollection<CameraProxyViewModel>();

        /// <summary>
        /// The list is shown and the open-camera view is hidden until OnOpen swaps them.
        /// </summary>
        private bool _showCameraList = true;
        private bool _showOpenCamera;
        private string _popupTitle = "Camera";
        /// <summary>
        /// The default of true is replaced in the constructor by the value stored in the event
        /// group.
        /// </summary>
        private bool _addImagesToProject = true;

        private CameraManager _cameraManager;
        private CaptureManager _captureManager;
        private CameraFirmwareService _cameraFirmwareService;
        private CameraTimeSyncService _cameraTimeSyncService;
        private CameraPropertyService _cameraPropertyService;
        private OpenCameraViewModel _openCameraViewModel;
        private CameraFileViewModel _cameraFileDialog;
        private CameraTraceViewModel _cameraTraceViewModel;
        private string _cameraInfo;
        /// <summary>
        /// Items enabled only while a camera is connected; UpdateMenus sets them opposite to
        /// _cameraListMenuList.
        /// </summary>
        private List<MenuItem> _cameraMenuList = new List<MenuItem>();
        /// <summary>
        /// Items enabled only while no camera is connected.
        /// </summary>
        private List<MenuItem> _cameraListMenuList = new List<MenuItem>();
        private IKeyboardHandler _keyboardHandler;
        private IWindowManager _windowManager;
        private ProjectManager _projectManager;
        private CameraEventGroup _cameraEventGroup;
        private Action<string, bool> _selectImageForViewing;

        /// <summary>
        /// The enum value is the client id given to the data event subscription, and
        /// HandleDataEvent switches on it.
        /// </summary>
        private enum EventId
        {
            kAutoAddImagesToProject,
        }

        public CameraViewModel(string title, ProgramOptions programOptions, CameraManager cameraManager, CaptureManager captureManager, CameraFirmwareService cameraFirmwareService, CameraTimeSyncService cameraTimeSyncService, CameraPropertyService cameraPropertyService, IKeyboardHandler keyboardHandler, IWindowManager windowManager, ProjectManager projectManager, CameraEventGroup cameraEventGroup, Action<string, bool> selectImageForViewing, Action<string, List<KeyList>> addLocalKeys, Action<string> removeLocalKeys) : base(title, null, addLocalKeys, removeLocalKeys)
        {
            _cameraManager = cameraManager;
            _captureManager = captureManager;
            _projectManager = projectManager;
            _cameraFirmwareService = cameraFirmwareService;
            _cameraTimeSyncService = cameraTimeSyncService;
            _cameraPropertyService = cameraPropertyService;
            _cameraManager.CameraListChangedEvent += OnCameraListChanged;
            _captureManager.ImageReceived += OnCaptureImageReceived;
            _keyboardHandler = keyboardHandler;
            _selectImageForViewing = selectImageForViewing;
            _windowManager = windowManager;
            _cameraEventGroup = cameraEventGroup;

            Menu = new P1WindowsFoundation.Window.Menu(title, this);
            _cameraListMenuList.Add(Menu.AddActionMenu("Add IP camera...", () => { AddIpCamera(); }));
            _cameraListMenuList.Add(Menu.AddActionMenu("Ping IP cameras", () => { PingIpCameras(); }));
            // The second argument matches the name of the AddImagesToProject property on this view
            // model, so both must change together. The item is in neither menu list, so
            // UpdateMenus never disables it.
            Menu.AddOptionMenu("Automatically add captured images to thumbnails", "AddImagesToProject");
            Menu.AddMenuSeparator();
            _cameraMenuList.Add(Menu.AddActionMenu("Update Firmware...", () => { UpdateCameraFirmware(); }));
            _cameraMenuList.Add(Menu.AddActionMenu("Upload File...", () => { UploadFile(); }));
            _cameraMenuList.Add(Menu.AddActionMenu("Download File...", () => { DownloadFile(); }));
            if (programOptions.EnableCameraTrace)
            {
                _cameraMenuList.Add(Menu.AddActionMenu("Live Trace...", () => { OpenLiveTrace(); }, Key.L));
            }
            
            // Closing goes through the open camera view model, which then calls back into OnClose
            // here with its proxy.
            _cameraMenuList.Add(Menu.AddActionMenu("Close", () => { _openCameraViewModel?.OnClose(); }));

            // Data events are delivered through the dispatcher of the thread running this
            // constructor, at Normal priority.
            var dataEventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);
            _cameraEventGroup.AddCapturedImagesToProject.Subscribe(dataEventDispatcher, (int) EventId.kAutoAddImagesToProject);

            // If the stored value differs from the default of true, the setter writes that same
            // value back to the group.
            AddImagesToProject = _cameraEventGroup.AddCapturedImagesToProject.Data;

            // The cameras found, to be made expected: an expected camera is connected and can be opened.
            // It also adds the stored IP cameras.
            ExpectedCameras = new ExpectedCamerasViewModel("Cameras", cameraManager, keyboardHandler, windowManager, cameraEventGroup);

            _cameraFileDialog = new CameraFileViewModel(keyboardHandler);
            _cameraTraceViewModel = new CameraTraceViewModel(keyboardHandler);

            // The menus start in the disconnected state: camera actions are off and list actions
            // are on.
            UpdateMenus(false);

            // Fills the list from the cameras already known, because the changed event only
            // reports later changes.
            OnCameraListChanged(_cameraManager.CameraList);
            // The handler is attached after the first fill, so only later list changes raise the
            // ShowNoCameraText notification.
            this.CameraList.CollectionChanged += UpdateShowNoCameraText;

            Termination.OnBeginTerminate += OnTermination;
        }

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch ((EventId)clientId)
            {
                case EventId.kAutoAddImagesToProject:
                    // The setter writes back to the group only when this value differs from the
                    // current field.
                    AddImagesToProject = _cameraEventGroup.AddCapturedImagesToProject.Data;
                    break;
            }
        }

        /// <summary>
        /// Rebuilds every entry from scratch on each change, so earlier CameraProxyViewModel
        /// instances and their state are dropped.
        /// </summary>
        private void OnCameraListChanged(ConcurrentDictionary<string, InSight.Camera.CameraProxy> cameraList)
        {
            CameraList.Clear();

            var stringBuilder = new System.Text.StringBuilder();
            // The second OrderBy is the primary sort. LINQ's OrderBy is stable, so the id order
            // survives within each group. USB cameras (key false) come first. Example: B (USB), A
            // (IP), C (USB) gives B, C, A.
            foreach (var cameraProxy in cameraList.Values.OrderBy(x => x.GetId()).OrderBy(x => !x.IsUsb))
            {
                stringBuilder.AppendLine($"{cameraProxy.Name}");
                CameraList.Add(new CameraProxyViewModel(cameraProxy, OnOpen, OnClose, OnRemove));
            }

            // One camera name per line, in the same order as the list.
            CameraInfo = stringBuilder.ToString();
        }

        private void OnCaptureImageReceived(CaptureImageReceivedEventArgs args)
        {
            Logger.LogDebug($"CameraViewModel received image: Camera={args.CameraId}, Sequence={args.SequenceNumber}, Time={args.CaptureTime:HH:mm:ss.fff}");
            UpdateCaptureStatistics(args.CameraId, args);
        }

        private void UpdateCaptureStatistics(string cameraId, CaptureImageReceivedEventArgs args)
        {
            // Only the first entry with a matching id is updated. Images from cameras not in the
            // list are ignored.
            var cameraViewModel = CameraList.FirstOrDefault(c => c.CameraProxy.GetId() == cameraId);
            if (cameraViewModel != null)
            {
                cameraViewModel.UpdateLastCaptureTime(args.CaptureTime);
                Logger.LogDebug($"CameraViewModel: Updated capture time for {cameraId} to {args.CaptureTime:HH:mm:ss.fff}");
            }
        }

        private void OnCameraConnectedChange(bool isConnected)
        {
            StatusBar.Status($"Connected {isConnected}", 10);

            if (isConnected)
            {
                // The trace window follows the camera currently opened and is detached when it
                // disconnects.
                _cameraTraceViewModel.CameraProxy = OpenCameraProxy;
            }
            else
            {
                _cameraTraceViewModel.CameraProxy = null;
            }
            UpdateMenus(isConnected);
        }

        private void UpdateMenus(bool isConnected)
        {
            foreach (var menu in _cameraMenuList)
            {
                menu.IsEnabled = isConnected;
            }

            foreach (var menu in _cameraListMenuList)
            {
                menu.IsEnabled = !isConnected;
            }
        }

        /// <summary>
        /// The busy cursor is disposed when the method returns. The status entry is completed on
        /// both paths.
        /// </summary>
        private void OnOpen(CameraProxy cameraProxy)
        {
            using var uiBusyCursor = new UiBusyCursor();
            int statusId = StatusBar.Status(Strings.Lookup("Generic", "Open camera"));
            if (cameraProxy.Connected)
            {
                OpenCameraViewModel = new OpenCameraViewModel(_keyboardHandler, _windowManager, cameraProxy, OnClose, _cameraEventGroup, OnImageReceived, _selectImageForViewing, _captureManager);
                // The handler is attached before the direct call below, so later connection
                // changes from the open camera reach the same path.
                OpenCameraViewModel.ConnectedEvent += OnCameraConnectedChange;
                OnCameraConnectedChange(cameraProxy.Connected);
                ShowCameraList = false;
                ShowOpenCamera = true;
            }
            else
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, _popupTitle, "Unable to access camera");
            }
            StatusBar.Completed(statusId);
        }

        public void OnTermination()
        {
            if (OpenCameraViewModel != null)
            {
                // Closing the open camera also runs OnClose here, which returns the view to the
                // list.
                OpenCameraViewModel.OnClose();
            }
        }

        private void OnClose(CameraProxy cameraProxy)
        {
            // Uses the stored view model rather than the argument. It detaches so that events from
            // the closed camera no longer change the menus.
            OpenCameraViewModel.ConnectedEvent -= OnCameraConnectedChange;
            // The closed camera is treated as disconnected, so the camera menus are disabled, the
            // list menus are enabled and the trace target is cleared.
            OnCameraConnectedChange(false);
            ShowCameraList = true;
            ShowOpenCamera = false;
        }

        public void OnAddIpCamera()
        {
            AddIpCamera();
        }

        private void AddIpCamera()
        {
            // The dialog starts from a camera with an empty name and address. The camera is added
            // only inside the callback, because ShowDialogAsync is not awaited.
            var addNetworkCamera = new EditCameraProxyViewModel(new NetworkCamera("", ""), proxy =>
            {
                AddCamera(proxy.Name, proxy.IpAddress);
            });
            _windowManager.ShowDialogAsync(addNetworkCamera);
        }

        private void AddCamera(string name, string ipAddress)
        {
            // The list is read, changed and assigned back so the group receives a set. Duplicate
            // names or addresses are not checked.
            var ipCameraList = _cameraEventGroup.IpCameraList.Data;
            ipCameraList.Add(new(name, ipAddress));
            _cameraEventGroup.IpCameraList.Data = ipCameraList;

            _cameraManager.AddIpCamera(name, ipAddress);
        }

        /// <summary>
        /// Removes the stored entry whose address matches the proxy's address, then removes the
        /// camera from the manager.
        /// </summary>
        private void OnRemove(CameraProxy cameraProxy)
        {
            var ipCameraList = _cameraEventGroup.IpCameraList.Data;
            int index = -1;
            int count = 0;
            foreach (var ipCamera in ipCameraList)
            {
                if (ipCamera.Item2 == cameraProxy.IpAddress)
                {
                    // When several entries match, index ends on the last one, so only that entry
                    // is removed. Example: addresses X, Y, X; removing X gives index 2 and leaves
                    // X, Y.
                    index = count;
                }
                count++;
            }

            if (index >= 0)
            {
                ipCameraList.RemoveAt(index);
            }

            // Written back even when nothing matched. The manager removal below happens in either
            // case.
            _cameraEventGroup.IpCameraList.Data = ipCameraList;

            _cameraManager.RemoveIpCamera(cameraProxy);
        }

        /// <summary>
        /// Drops the most recently appended stored entry and leaves an empty list unchanged. It
        /// does not touch the camera manager.
        /// </summary>
        private void DeleteIpCamera()
        {
            var ipCameraList = _cameraEventGroup.IpCameraList.Data;
            if (ipCameraList.Count > 0)
            {
                ipCameraList.RemoveAt(ipCameraList.Count - 1);
            }

            _cameraEventGroup.IpCameraList.Data = ipCameraList;
        }
        private void PingIpCameras()
        {
            // Runs on a pool thread so that blocking pings do not hold up the caller.
            Task.Run(() =>
            {
                // Every camera that is not USB is treated as an IP camera. ToList takes a snapshot
                // before the parallel loop.
                var ipCameras = _cameraManager.CameraList.Values.Where(x => x.IsUsb == false).ToList();
                if (ipCameras.Count > 0)
                {
                    int statusId = StatusBar.Start($"Pinging {ipCameras.Count} IP cameras");
                    // The cameras are pinged concurrently, so the per-camera status lines can
                    // appear in any order.
                    Parallel.ForEach(ipCameras, cameraProxy =>
                    {
                        bool success = PingHost(cameraProxy.IpAddress);
                        var result = success ? "OK" : "failed";
                        StatusBar.Status($"Ping {cameraProxy.Name} {cameraProxy.IpAddress} {result}");
                    });
                    StatusBar.Completed(statusId);
                }
                else
                {
                    StatusBar.Status("No IP cameras found");
                }
            });
        }

        /// <summary>
        /// Returns true only when the reply status is Success. A PingException gives false, and
        /// other exceptions propagate. The Ping instance is disposed in every case.
        /// </summary>
        public static bool PingHost(string nameOrAddress)
        {
            bool pingable = false;
            System.Net.NetworkInformation.Ping? pinger = null;
            try
            {
                pinger = new System.Net.NetworkInformation.Ping();
                var reply = pinger.Send(nameOrAddress);
                pingable = reply.Status == System.Net.NetworkInformation.IPStatus.Success;
            }
            catch (System.Net.NetworkInformation.PingException)
            {
                // Discard PingExceptions and return false;
            }
            finally
            {
                pinger?.Dispose();
            }

            return pingable;
        }

        private void UpdateShowNoCameraText(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs args)
        {
            NotifyOfPropertyChange("ShowNoCameraText");
        }

        private void OpenLiveTrace()
        {
            // A single trace window instance is reused: if it is already active it is only brought
            // forward.
            if (_cameraTraceViewModel.IsActive)
            {
                _cameraTraceViewModel.BringToFront();
                return;
            }

            _windowManager.ShowWindowAsync(_cameraTraceViewModel);
        }

        private void DownloadFile()
        {
            // Does nothing when no camera is open. One shared dialog instance serves both transfer
            // directions.
            if (OpenCameraProxy != null)
            {
                _cameraFileDialog.Open(_windowManager, OpenCameraProxy, CameraFileViewModel.TransferType.Download);
            }
        }

        private void UploadFile()
        {
            if (OpenCameraProxy != null)
            {
                _cameraFileDialog.Open(_windowManager, OpenCameraProxy, CameraFileViewModel.TransferType.Upload);
            }
        }

        private void UpdateCameraFirmware()
        {
            string? fileName = null;
            string initFileName = "";
            var dialog = new OpenFileDialog
            {
                Multiselect = false,
                CheckFileExists = true,
                CheckPathExists = true,
                ValidateNames = false,
                FileName = initFileName,
                Filter = "Firmware (*.fwr)|*.fwr|Firmware Package (*.fwp)|*.fwp|All Files|*.*"
            };

            var result = dialog.ShowDialog();
            // A cancelled or dismissed dialog returns before any camera is touched.
            if (!result.HasValue || !result.Value)
            {
                return;
            }

            fileName = dialog.FileName;

            if (OpenCameraProxy != null)
            {
                using var uiBusyCursor = new UiBusyCursor();

                var cameraProxy = OpenCameraProxy;
                try
                {
                    // A rejected upload throws. It is reported in the status bar, and no progress
                    // tracking starts.
                    cameraProxy.Camera.UploadFile(UploadFileId.UPLOAD_FILE_FIRMWARE_PACKAGE, fileName);
                    // Because the target is async void, Invoke returns once it reaches its first
                    // incomplete await. Later failures in it are not seen by the catch below.
                    Dispatcher.CurrentDispatcher.Invoke(ShowFirmwareUpdateProgress);
                }
                catch (Exception ex)
                {
                    StatusBar.Status(Strings.Lookup("Generic", "Firmware was rejected") +"\n" + ex.Message);
                }
            }
        }
        
        private async void ShowFirmwareUpdateProgress()
        {
            // The proxy is taken before the open camera is closed. That same proxy is tracked and
            // then reopened.
            var cameraProxy = OpenCameraProxy;
            if (cameraProxy == null || _cameraFirmwareService == null)
            {
                return;
            }

            _openCameraViewModel?.OnClose();
            
            // Set by the progress bar's cancel action. It only stops UI updates and changes the
            // final status; it does not end the tracking call.
            bool cancelFirmwareProgress = false;
          
            int statusId = StatusBar.Status(Strings.Lookup("Generic", "Update firmware"));
            
            var progress = ProgressBar.Create("Download Firmware", () => cancelFirmwareProgress = true);
            await progress.SetMax(100);
            await progress.SetProgress(1);
            
            // Track progress percentage to avoid unnecessary updates
            int lastProgressPercent = 1;
            string? lastMessage = null;
            
            // Subscribe to progress events to update UI
            void OnProgressChanged(object? sender, FirmwareProgressEventArgs args)
            {
                if (cancelFirmwareProgress)
                    return;
                
                // The multiplication is done in long so that large step counts cannot overflow
                // int. Example: 37 of 120 gives 3700 / 120 = 30. A MaxSteps of 0 gives 0.
                int percent = args.MaxSteps > 0 ? (int)(args.CurrentStep * 100L / args.MaxSteps) : 0;
                percent = Math.Clamp(percent, 0, 100);
                
                // Only update if progress changed or message changed (message changes on completion/error)
                bool messageChanged = !string.IsNullOrEmpty(args.Message) && args.Message != lastMessage;
                // Skips events that would repeat the last shown percentage and text.
                if (percent == lastProgressPercent && !messageChanged)
                    return;
                
                lastProgressPercent = percent;
                
                // For message changes, update both text and progress together and don't call progress.SetProgress again
                if (messageChanged)
                {
                    lastMessage = args.Message;
                    _ = progress.SetTextAndProgress(args.Message!, percent);
                }
                else
                {
                    // Progress-only update
                    _ = progress.SetProgress(percent);
                }
            }
            
            // Subscribed before tracking starts so that no early events are missed. It is removed
            // in finally on every path.
            _cameraFirmwareService.ProgressChanged += OnProgressChanged;
            
            bool success;
            try
            {
                // Start firmware update and monitor progress
                success = await _cameraFirmwareService.TrackFirmwareUpdateAsync(
                    cameraProxy,
                    120,
                    210);
            }
            catch (Exception ex)
            {
                // The finally block still unsubscribes and closes the progress bar before this
                // early return.
                Logger.LogWarning("Firmware update tracking failed: " + ex.Message);
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "failed"));
                return;
            }
            finally
            {
                _cameraFirmwareService.ProgressChanged -= OnProgressChanged;
                progress.Close();
            }
            
            // Cancellation is checked first, so a cancelled run is reported as cancelled even if
            // tracking succeeded.
            if (cancelFirmwareProgress)
            {
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "cancelled"));
            }
            else if (success)
            {
                // Firmware update completed successfully - reopen the camera
                OnOpen(cameraProxy);
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "completed"));
            }
            else
            {
                await PopupMessage.Show(MessageNumber.NoMessageNumber, "Firmware Update", "Firmware update timed out or failed");
                StatusBar.Completed(statusId, Strings.Lookup("Generic", "failed"));
            }
        }

        public void GetCameraLogs()
        {
            if (OpenCameraProxy == null)
                return;

            string? fileName = null;
            // The suggested name is built from the open camera's serial number; serial AB12 gives
            // Camera_AB12.Log.
            string initFileName = "Camera_" + OpenCameraProxy.SerialNo + ".Log";
            var dialog = new SaveFileDialog
            {
                CheckFileExists = false,
                CheckPathExists = true,
                ValidateNames = false,
                FileName = initFileName,
            };

            var result = dialog.ShowDialog();
            if (result.HasValue && result.Value)
            {
                fileName = dialog.FileName;
            }

            if (fileName == null)
                return;

            PopupMessage.Show(MessageNumber.NoMessageNumber, "Camera", "Not supported yet");
        }

        public bool AddImagesToProject
        {
            get
            {
                return _addImagesToProject;
            }
            set
            {
                // Set returns true only when the value changes, so the group is written only on a
                // real change.
                if (Set(ref _addImagesToProject, value))
                {
                    _cameraEventGroup.AddCapturedImagesToProject.Data = value;
                }
            }
        }

        private void OnImageReceived(string fullPath)
        {
            // Each received image is added on its own and not awaited. Nothing is added when the
            // option is off or no project is open.
            if (_addImagesToProject && _projectManager.CurrentProject != null)
            {
                var fileList = new List<string>();
                fileList.Add(fullPath);
                _ = AddIIQFiles(fileList);
            }
        }

        private async Task AddIIQFiles(List<string> fileList)
        {
            Logger.LogDebug($"Adding {fileList.Count} IIQ files");
            var project = _projectManager.CurrentProject;
            // Checked again because the current project may change between OnImageReceived and
            // this call.
            if (project == null)
            {
                Logger.LogDebug("No current project");
                return;
            }

            if (!await project.TryAddImages(fileList, true))
            {
                // The popup is not awaited, so the method returns while the message is still
                // shown.
                _ = PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Camera"), Strings.Lookup("Message.Message", "Failed adding image to the project"));
                Logger.LogWarning("Unable to add all images to project");
                return;
            }
        }

        public string CameraInfo
        {
            get { return _cameraInfo; }
            set { Set(ref _cameraInfo, value); }
        }

        private InSight.Camera.CameraProxy? OpenCameraProxy
        {
            get
            {
                // Null while no camera is open. Firmware, upload and download actions return early
                // in that case.
                return _openCameraViewModel?.CameraProxy;
            }
        }

        public bool ShowCameraList
        {
            get { return _showCameraList; }
            set { Set(ref _showCameraList, value); }
        }

        public bool ShowOpenCamera
        {
            get { return _showOpenCamera; }
            set { Set(ref _showOpenCamera, value); }
        }

        public bool ShowNoCameraText
        {
            // True both when the list is empty and when no listed camera is available.
            get { return CameraList.Where(c => c.CameraIsAvailable == true).ToList().Count == 0; }
        }

        public ExpectedCamerasViewModel ExpectedCameras { get; }

        public OpenCameraViewModel OpenCameraViewModel
        {
            get { return _openCameraViewModel; }
            // Set raises a change notification so the view can show the new open camera.
            set { Set(ref _openCameraViewModel, value); }
        }

        public string CameraListLabel => Strings.Lookup("Camera", "Cameras");

        public string NoCamerasText => Strings.Lookup("Camera", "No cameras found");

        public string AddButtonText => Strings.Lookup("Camera", "Add Network Camera");

        public string AddButtonToolTip => Strings.Lookup("Camera", "Bonjour is not supported, so IP cameras need to be created manually");
    }
}
