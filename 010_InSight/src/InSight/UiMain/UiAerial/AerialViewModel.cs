/*
 * Runs the camera screen: a left tab strip holding an all-cameras tab plus one tab per expected
 * camera, and a right strip holding the camera list. CameraManager list changes are posted to the
 * UI thread, where each proxy gets one AerialCameraViewModel matched by Id. Expected cameras also
 * join the all-cameras view and get a tab, and stale ones are closed and removed. Each camera view
 * model reports expectation changes through OnCameraProxyChanged and captured files through
 * OnImageReceived. The selected tab fills the shared Menu, and tab alarms are merged into one
 * AlarmEvent.
 */
using InSight.Camera;
using InSight.Camera.Services;
using InSight.CaptureManagement;
using InSight.EventGroups;
using InSight.Project;
using InSight.UiStatusBar;
using P1Infrastructure.DataEventStorage;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.Window;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Threading;
using Caliburn.Micro;
// CA1416 suppress warnings for platform compatibility
#pragma warning disable CA1416

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// Main screen that show all available cameras
    /// </summary>

    internal class AerialViewModel : MainWindowContents, IDataEventHandler
    {
        private readonly IPreviewKeyboardHandler _keyboardHandler;
        private readonly IWindowManager _windowManager;

        private readonly ProjectManager _projectManager;
        private readonly CameraEventGroup _cameraEventGroup;

        private readonly CameraManager _cameraManager;
        private readonly CaptureManager _captureManager;

        private readonly CameraFirmwareService _cameraFirmwareService;
        private readonly CameraTimeSyncService _cameraTimeSyncService;
        private readonly CameraPropertyService _cameraPropertyService;
        private readonly CameraHwTriggerService _cameraHwTriggerService;

        private readonly DataEventStorage _cameraSettingsStorage;
        private readonly string _cameraSettingsStorageGroup;

        public ObservableCollection<TabViewModel> Tabs { get; } = new ObservableCollection<TabViewModel>();
        public ObservableCollection<TabViewModel> RightTabs { get; } = new ObservableCollection<TabViewModel>();

        private TabViewModel _selectedTab;

        /// <summary>
        /// This one instance is passed to every AerialCameraViewModel created below, so the chosen
        /// setting set and group expansion state are shared by all camera tabs.
        /// </summary>
        readonly CameraSettingsSet _cameraSettingsSet = new CameraSettingsSet();
        private readonly Action<string, bool> _selectImageForViewing;

        public event Action<int> AlarmEvent;

        private readonly AerialAllCameraViewModel _aerialAllCameraViewModel;
        /// <summary>
        /// Takes the file paths of captured images. It is fed only while a project is open, and it
        /// is stopped in OnTermination.
        /// </summary>
        private readonly ReceivedImageQueue _imageQueue;

        /// <summary>
        /// Set first thing in OnTermination. Camera-list updates already queued on the UI thread
        /// check it and return without touching the tabs.
        /// </summary>
        private bool _isTerminating;

        private bool _addImagesToProject = true;
        /// <summary>
        /// Holds every camera view model created, expected or not, and is searched by
        /// CameraProxy.Id so a proxy never gets a second view model. Only the expected ones are
        /// also in Tabs.
        /// </summary>
        private readonly List<AerialCameraViewModel> _aerialCameraViewModels = new List<AerialCameraViewModel>();

        public AerialViewModel(
            string title,
            CameraManager cameraManager,
            CaptureManager captureManager,
            CameraFirmwareService cameraFirmwareService,
            CameraTimeSyncService cameraTimeSyncService,
            CameraPropertyService cameraPropertyService,
            CameraHwTriggerService cameraHwTriggerService,
            IPreviewKeyboardHandler keyboardHandler,
            IWindowManager windowManager,
            ProjectManager projectManager,
            CameraEventGroup cameraEventGroup,
            DataEventStorage cameraSettingsStorage,
            string cameraSettingsStorageGroup,
            Action<string, bool> selectImageForViewing,
            Action<string, List<KeyList>> addLocalKeys,
            Action<string> removeLocalKeys)
            : base(title, null, addLocalKeys, removeLocalKeys)
        {
            _cameraManager = cameraManager;
            _captureManager = captureManager;
            _cameraFirmwareService = cameraFirmwareService;
            _cameraTimeSyncService = cameraTimeSyncService;
            _cameraPropertyService = cameraPropertyService;
            _cameraHwTriggerService = cameraHwTriggerService;
            _projectManager = projectManager;
            _keyboardHandler = keyboardHandler;
            _windowManager = windowManager;
            _cameraEventGroup = cameraEventGroup;
            _cameraSettingsStorage = cameraSettingsStorage;
            _cameraSettingsStorageGroup = cameraSettingsStorageGroup;
            _selectImageForViewing = selectImageForViewing;

            // The queue is built from the project manager, which the queue can use to add the
            // received images to the project.
            _imageQueue = new ReceivedImageQueue(projectManager);

            // Subscribed before the initial OnCameraListChanged call at the end of the
            // constructor, so changes raised from here on are not missed.
            _cameraManager.CameraListChangedEvent += OnCameraListChanged;

            Menu = new Menu("Camera", this, null); ;
            
            IsInfoBarVisible = false;

            // IsVisible is true, so AddTab selects this tab. Being added first, it stays at index
            // 0 of Tabs, which Shift+0 selects and RemoveTab falls back to.
            _aerialAllCameraViewModel = new AerialAllCameraViewModel( 
                "All Cameras",
                cameraManager,
                captureManager,
                cameraFirmwareService,
                cameraTimeSyncService,
                cameraPropertyService,
                cameraEventGroup)
            { IsVisible = true };

            AddTab(_aerialAllCameraViewModel, Tabs);
            // The cameras found, to be made expected (connected), beside the camera tabs.
            RightTabs.Add(new ExpectedCamerasViewModel("Cameras", cameraManager, keyboardHandler, windowManager, cameraEventGroup));

            // Shift+0 to Shift+4 map directly to Tabs indexes, where 0 is the all-cameras tab and
            // 1 to 4 are camera tabs in the order they were added.
            keyboardHandler.AddGlobalShortcut(
                "Select All Cameras",
                Key.D0,
                ()=>SelectTabNo(0),
                "",
                ModifierKeys.Shift);

            keyboardHandler.AddGlobalShortcut(
                "Select camera 1",
                Key.D1,
                ()=>SelectTabNo(1),
                "",
                ModifierKeys.Shift);

            keyboardHandler.AddGlobalShortcut(
                "Select camera 2",
                Key.D2,
                ()=>SelectTabNo(2),
                "",
                ModifierKeys.Shift);

            keyboardHandler.AddGlobalShortcut(
                "Select camera 3",
                Key.D3,
                ()=>SelectTabNo(3),
                "",
                ModifierKeys.Shift);

            keyboardHandler.AddGlobalShortcut(
                "Select camera 4",
                Key.D4,
                ()=>SelectTabNo(4),
                "",
                ModifierKeys.Shift);

            // Builds tabs for cameras the manager already knows. The work is posted with
            // BeginOnUIThread, so these tabs appear only after the constructor returns.
            OnCameraListChanged(_cameraManager.CameraList);

            // Registered last, so shutdown can close every camera view model and terminate every
            // proxy.
            Termination.OnBeginTerminate += OnTermination;
        }

        /// <summary>
        /// The passed level is ignored, and the worst level is recomputed over all tabs. For
        /// example, tabs at 0, 2 and 1 report 2. Because the count starts at 0, negative levels
        /// report 0.
        /// </summary>
        private void OnAlarm(int alarmLevel)
        {
            var worstAlarm = 0;
            foreach (var tab in Tabs)
            {
                if (tab.AlarmLevel > worstAlarm)
                {
                    worstAlarm = tab.AlarmLevel;
                }
            }
            AlarmEvent?.Invoke(worstAlarm);
        }

        /// <summary>
        /// A duplicate is only logged and still added, which also subscribes its handlers a second
        /// time. A visible tab becomes the selection, and this rebuilds the menu.
        /// </summary>
        private void AddTab(TabViewModel tab, ObservableCollection<TabViewModel> tabs)
        {
            if (tabs.Contains(tab))
            {
                Logger.LogWarning("Tab added twice: "+tab.Name);
            }
                
            tabs.Add(tab);
            tab.PropertyChanged += OnTabPropertyChanged;
            if (tab.IsVisible)
            {
                SelectedTab = tab;
            }
            tab.AlarmEvent += OnAlarm;
        }

        /// <summary>
        /// The selection falls back to tabs[0] (the all-cameras tab in Tabs) before removal, so
        /// SelectedTab never points at a removed tab.
        /// </summary>
        private void RemoveTab(TabViewModel tab, ObservableCollection<TabViewModel> tabs)
        {
            tab.PropertyChanged -= OnTabPropertyChanged;
            if (SelectedTab == tab)
            {
                SelectedTab = tabs[0];
            }
            Tabs.Remove(tab);
            tab.AlarmEvent -= OnAlarm;
        }

        /// <summary>
        /// Any tab turning IsVisible acts as a selection request: the previous selection is hidden
        /// and the sender becomes SelectedTab.
        /// </summary>
        private void OnTabPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IsVisible")
            {
                if (SelectedTab != null)
                {
                    SelectedTab.IsVisible = false;
                }

                SelectedTab = sender as TabViewModel;
            }
        }
        
        /// <summary>
        /// Out-of-range numbers are ignored. For example, with two camera tabs Tabs.Count is 3, so
        /// Shift+3 and Shift+4 do nothing.
        /// </summary>
        private void SelectTabNo(int tabNo)
        {
            if (tabNo < Tabs.Count)
            {
                Tabs[tabNo].IsVisible = true;
            }
        }
        
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
        }

    
        
        /// <summary>
        /// Posted to the UI thread without waiting. Tabs and the all-cameras list are bound
        /// collections, and the caller may be on another thread.
        /// </summary>
        private void OnCameraListChanged(ConcurrentDictionary<string, CameraProxy> cameraList)
        {
            Execute.BeginOnUIThread(()=>
                    {
                        OnCameraListChangedOnUIThread(cameraList);
                    });
        }

        private void OnCameraListChangedOnUIThread(ConcurrentDictionary<string, CameraProxy> cameraList)
        {
            // A queued update can run after OnTermination has closed everything, so it must not
            // recreate or remove tabs.
            if (_isTerminating)
            {
                return;
            }

            // Present USB cameras before IP cameras
            var cameraProxies = cameraList.Values.ToList().OrderByDescending(x => x.IsUsb);

            // cameraProxies is an ordered view over a one-time snapshot list, so every loop and
            // Contains below sees the same cameras even if the dictionary changes meanwhile.
            foreach (var tempCam in cameraProxies)
            {
                Logger.LogDebug($"{tempCam.SerialNo} Expected: {tempCam.IsExpected} Available: {tempCam.Available} Connected: {tempCam.Connected}");
            }

            foreach (var cameraProxy in cameraProxies)
            {
                // The tab title is the serial number, or the proxy name when the serial number is
                // null or empty.
                var camName = cameraProxy.SerialNo;
                if (string.IsNullOrEmpty(camName))
                {
                    camName = cameraProxy.Name;
                }

                var found = false;

                // All known view models are searched, including cameras not expected, so a camera
                // is never wrapped twice.
                foreach (var cam in _aerialCameraViewModels)
                {
                    if (cam.CameraProxy.Id == cameraProxy.Id)
                    {
                        found = true;
                    }
                }

                // A new proxy always gets a view model with callbacks into this class. Only an
                // expected proxy gets a tab and a place in the all-cameras view now; one expected
                // later gets them through OnCameraProxyChanged.
                if (!found)
                {
                    StatusBar.Status("Found camera "+camName, 10);
                    var aerialCameraViewModel = new AerialCameraViewModel(
                        camName,
                        _keyboardHandler,
                        _windowManager,
                        cameraProxy,
                        _captureManager,
                        _cameraFirmwareService,   
                        _cameraTimeSyncService,
                        _cameraPropertyService,
                        _cameraHwTriggerService,
                        OnCameraProxyChanged,
                        OnImageReceived,
                        _selectImageForViewing,
                        _cameraSettingsSet);

                    if (cameraProxy.IsExpected)
                    {
                        _aerialAllCameraViewModel.AddCameraViewModel(aerialCameraViewModel);
                        AddTab(aerialCameraViewModel, Tabs);
                    }

                    _aerialCameraViewModels.Add(aerialCameraViewModel);
                }
                else
                {
                    // For a known proxy, the all-cameras list is reconciled against the snapshot.
                    // Removals are collected first because the list cannot be changed while it is
                    // being enumerated.
                    var toRemove = new List<AerialCameraViewModel>();
                    foreach (var cameraViewModel in _aerialAllCameraViewModel.CameraViewModelList)
                    {
                        // The matching camera either gets the new availability, if still expected,
                        // or is dropped from the tabs, if no longer expected.
                        if (cameraViewModel.CameraProxy.GetId() == cameraProxy.GetId())
                        {
                            if (cameraProxy.IsExpected)
                            {
                                cameraViewModel.OnCameraAvailableChange(cameraProxy.Available);
                            }
                            else
                            {
                                toRemove.Add(cameraViewModel);
                            }
                        }
                        else if (!cameraProxies.Contains(cameraViewModel.CameraProxy))
                        {
                            // A tabbed camera whose proxy is gone from the snapshot is removed as
                            // well. This check runs again for each known proxy in the loop.
                            toRemove.Add(cameraViewModel);
                        }
                    }

                    // Closing comes before removal, so the camera view model shuts down before it
                    // leaves the views and the tab strip.
                    foreach (var cameraViewModel in toRemove)
                    {
                        cameraViewModel.Close();
                        _aerialAllCameraViewModel.RemoveCameraViewModel(cameraViewModel);
                        RemoveTab(cameraViewModel, Tabs);
                        // A camera that left the list is forgotten, so it gets a new view model
                        // when it comes back; one no longer expected keeps its view model.
                        if (!cameraProxies.Contains(cameraViewModel.CameraProxy))
                        {
                            _aerialCameraViewModels.Remove(cameraViewModel);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Called by a camera view model when its proxy's expectation changes. Execute.OnUIThread
        /// waits for the UI thread. TaskCanceledException is dropped silently, and other exceptions
        /// are only logged at debug level.
        /// </summary>
        private void OnCameraProxyChanged(AerialCameraViewModel aerialCameraViewModel)
        {
            try
            {
                Execute.OnUIThread(() =>
                {
                    if (aerialCameraViewModel.CameraProxy.IsExpected)
                    {
                        // The Tabs check stops a repeated notification from adding the same camera
                        // twice. Connect runs only after the tab exists.
                        if (!Tabs.Contains(aerialCameraViewModel))
                        {
                            _aerialAllCameraViewModel.AddCameraViewModel(aerialCameraViewModel);
                            AddTab(aerialCameraViewModel, Tabs);
                            aerialCameraViewModel.Connect();
                        }
                    }
                    else
                    {
                        // The camera stays in _aerialCameraViewModels, so it can get its tab back
                        // if it is expected again.
                        aerialCameraViewModel.Close();
                        _aerialAllCameraViewModel.RemoveCameraViewModel(aerialCameraViewModel);
                        RemoveTab(aerialCameraViewModel, Tabs);
                    }
                });
            }
            catch (TaskCanceledException)
            {
            }
            catch (Exception ex)
            {
                Logger.LogDebug("OnCameraProxyChanged exception: " + ex.Message);
            }
        }

        /// <summary>
        /// The path is dropped when _addImagesToProject is false or no project is open. Otherwise
        /// it is queued rather than added here.
        /// </summary>
        private void OnImageReceived(string fullPath)
        {
            if (_addImagesToProject)
            {
                if (_projectManager.CurrentProject != null)
                {
                    _imageQueue.Add(fullPath);
                }
            }
        }

        public void OnTermination()
        {
            // The flag is set and the event unsubscribed first, so no list update runs while view
            // models and proxies are being torn down.
            _isTerminating = true;
            _cameraManager.CameraListChangedEvent -= OnCameraListChanged;

            _imageQueue.Stop();

            // This closes every camera view model, including ones without a tab. Proxies are
            // terminated only afterwards.
            foreach (var cam in _aerialCameraViewModels)
            {
                cam.Close();
            }

            _aerialAllCameraViewModel.CameraViewModelList.Clear();

            foreach (var cameraProxy in _cameraManager.CameraList.Values)
            {
                cameraProxy.Terminate();
            }
        }

        /// <summary>
        /// The menu is always cleared. PopulateMenu runs with Menu.ViewModel set to the tab, and
        /// the owner is set back to this view model afterwards. A null tab leaves the menu empty.
        /// </summary>
        private void SetupTabMenu(TabViewModel tab)
        {
            Menu.Clear();
            if (tab != null)
            {
                Menu.ViewModel = tab;
                tab.PopulateMenu(Menu);
                Menu.ViewModel = this;
            }
        }

        public TabViewModel SelectedTab
        {
            get => _selectedTab;
            set
            {
                // Set returns true only when the value changes, so re-selecting the same tab does
                // not rebuild the menu.
                if (Set(ref _selectedTab, value))
                {
                    SetupTabMenu(_selectedTab);
                }
            }
        }

        public AerialAllCameraViewModel AllCamerasViewModel => _aerialAllCameraViewModel;
    }
}
