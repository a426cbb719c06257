/*
 * Keeps the list of known USB and IP cameras and lets the user mark which are expected, capped at
 * four to match the camera tabs. Expected camera IDs and stored IP cameras are persisted through
 * CameraEventGroup data events. The constructor registers stored cameras with CameraManager. Each
 * camera-list change then rebuilds the entries, and in auto-expect mode it expects available USB
 * cameras up to the cap. Toggling an entry writes the ID list back through OnExpectedChange.
 */
using Caliburn.Micro;
using InSight.CaptureManagement;
using InSight.Camera;
using InSight.UiMain.UiCamera.Dialogs;
using P1WindowsFoundation.KeyboardManager;
using P1Infrastructure.DataEvents;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using P1Infrastructure.Logging;
using System;
using System.Collections.Concurrent;
using System.Collections.Specialized;
using P1Infrastructure.Localization;
using InSight.EventGroups;
using System.Windows.Threading;

namespace InSight.UiMain.UiAerial
{
    internal class ExpectedCamerasViewModel : TabViewModel, IDataEventHandler
    {
        private readonly CameraManager _cameraManager;
        private readonly IPreviewKeyboardHandler _keyboardHandler;
        private readonly IWindowManager _windowManager;
        private readonly CameraEventGroup _cameraEventGroup;
        /// <summary>
        /// This count of expected cameras controls whether expect switches stay enabled. It is
        /// recomputed on each list change and also incremented by AutoExpectIsEnabled.
        /// </summary>
        private int _noOfExpected;
        public BindableCollection<KnownCameraViewModel> CameraList { get; private set; } = new BindableCollection<KnownCameraViewModel>();
        /// <summary>
        /// Matches the four camera tabs reachable by Shift+1 to Shift+4.
        /// </summary>
        private readonly int _maxCameraTabs = 4;

        private enum EventId
        {
            kAutoExpect,
        }

        public ExpectedCamerasViewModel(string name, CameraManager cameraManager, IPreviewKeyboardHandler keyboardHandler, IWindowManager windowManager, CameraEventGroup cameraEventGroup)
            : base(name)
        {
            _cameraManager = cameraManager;
            _keyboardHandler = keyboardHandler;
            _windowManager = windowManager;
            _cameraEventGroup = cameraEventGroup;
            
            // Subscribed before stored cameras are added below, so any list change they raise
            // reaches this view model.
            _cameraManager.CameraListChangedEvent += OnCameraListChanged;

            // Import all know IP cameras
            var cameraList = _cameraEventGroup.ExpectedCameraList.Data;
            // Each stored IP camera is registered, and its ID is removed from cameraList. What
            // remains in cameraList is then handled as USB camera IDs.
            foreach (var cameraInfo in _cameraEventGroup.IpCameraList.Data)
            {
                var proxy = _cameraManager.AddIpCamera(cameraInfo.Item1, cameraInfo.Item2);
                cameraList.Remove(proxy.Id);
            }

            var autoExpect = _cameraEventGroup.AutoExpect.Data;
            var list = _cameraEventGroup.ExpectedCameraList.Data;
            // In auto-expect mode the remaining non-IP IDs are removed from the list written back.
            // Otherwise each one is registered as a USB camera, so it is listed before it is
            // detected.
            if (autoExpect)
            {
                foreach (var cameraId in cameraList)
                {
                    list.Remove(cameraId);
                }
            }
            else
            {
                foreach (var cameraId in cameraList)
                {
                    _cameraManager.AddUsbCamera(cameraId);
                }
            }

            if (autoExpect)
            {
                _cameraEventGroup.ExpectedCameraList.Data = list;
            }

            // Builds the entries from the current list. CollectionChanged is hooked only
            // afterwards, so this first fill does not go through UpdateShowNoCameraText.
            OnCameraListChanged(_cameraManager.CameraList);

            CameraList.CollectionChanged += UpdateShowNoCameraText;

            // Data events are delivered to HandleDataEvent on the dispatcher of the constructing
            // thread, at Normal priority.
            var dispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);

            _cameraEventGroup.AutoExpect.Subscribe(
                dispatcher, (int)EventId.kAutoExpect);
        }

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch (clientId)
            {
                // A change from any source refreshes the AutoExpect binding, and turning it on
                // expects USB cameras up to the cap.
                case (int)EventId.kAutoExpect:
                    NotifyOfPropertyChange(() => AutoExpect);
                    if (_cameraEventGroup.AutoExpect.Data)
                    {
                        AutoExpectIsEnabled();
                    }
                    break;

            }
        }

        private void OnCameraListChanged(ConcurrentDictionary<string, CameraProxy> cameraList)
        {

            // The lock on CameraList keeps calls that take the same lock from rebuilding it at the
            // same time.
            lock (CameraList)
            {
                // dc starts as all proxies. Entries whose proxy is still listed are kept and taken
                // out of dc, leaving dc with only new proxies.
                var dc = cameraList.Values.ToList();

                var list = new List<KnownCameraViewModel>();
                var toBeRemoved = new List<KnownCameraViewModel>();

                int noOfExpected = 0;
                foreach (var existingCamera in CameraList)
                {
                    if (cameraList.Values.Contains(existingCamera.CameraProxy))
                    {
                        list.Add(existingCamera);
                        dc.Remove(existingCamera.CameraProxy);
                        if (existingCamera.IsExpected)
                        {
                            noOfExpected++;
                        }
                    }
                    else
                    {
                        toBeRemoved.Add(existingCamera);
                    }
                }

                // Expected new proxies are counted before any auto-expect, so the cap includes
                // them.
                foreach (var cameraProxy in dc)
                {
                    if (cameraProxy.IsExpected)
                    {
                        noOfExpected++;
                    }
                }

                var autoExpect = _cameraEventGroup.AutoExpect.Data;

                foreach (var cameraProxy in dc)
                {
                    var knownCameraViewModel = new KnownCameraViewModel(cameraProxy, OnOpen, OnClose, OnRemove);
                    list.Add(knownCameraViewModel);
                    knownCameraViewModel.PropertyChanged += OnExpectedChange;

                    // With auto-expect on, new USB cameras are expected while room remains. For
                    // example, with 3 already expected and two new USB cameras, only the first
                    // becomes expected.
                    if (noOfExpected < _maxCameraTabs)
                    {
                        if (autoExpect)
                        {
                            if (cameraProxy.IsUsb)
                            {
                                noOfExpected++;
                                cameraProxy.IsExpected = true;
                            }
                        }
                    }
                }

                if (autoExpect)
                {
                    // Removed USB entries are un-expected, so their IDs leave the stored list
                    // through OnExpectedChange.
                    foreach (var knownCameraViewModel in toBeRemoved)
                    {
                        if (knownCameraViewModel.CameraIsUsb)
                        {
                            knownCameraViewModel.IsExpected = false;
                        }
                    }

                    // Each USB entry's IsExpected is brought in line with availability. Available
                    // cameras gain expectation only while under the cap, and unavailable expected
                    // ones give up their slot.
                    foreach (var knownCameraViewModel in list)
                    {
                        if (knownCameraViewModel.CameraIsUsb)
                        {
                            if (knownCameraViewModel.IsExpected != knownCameraViewModel.CameraIsAvailable)
                            {
                                if (knownCameraViewModel.CameraIsAvailable)
                                {
                                    if (noOfExpected < _maxCameraTabs)
                                    {
                                        knownCameraViewModel.IsExpected = knownCameraViewModel.CameraIsAvailable;
                                        // This updates the local count used for the check, which
                                        // then sets the field below.
                                        noOfExpected++;
                                    }
                                }
                                else if (knownCameraViewModel.IsExpected)
                                {
                                    noOfExpected--;
                                    knownCameraViewModel.IsExpected = knownCameraViewModel.CameraIsAvailable;
                                }
                            }
                        }
                    }
                }

                // The collection is replaced whole. OrderBy on !CameraIsUsb sorts false first, so
                // USB cameras lead.
                CameraList.Clear();
                // USB cameras are first
                CameraList.AddRange(list.OrderBy(x => !x.CameraIsUsb));

                // Setting the property, not the field, updates the IsExpectedEnabled switch on
                // every entry.
                NoOfExpected = noOfExpected;

                if (CameraList.Count != cameraList.Count)
                {
                    Logger.LogDebug($"CameraList has {CameraList.Count} ({cameraList.Count}) entries");
                }

                Logger.LogDebug($"CameraList has {CameraList.Count} entries");
            }
        }
        /// <summary>
        /// Walks the list in order, so USB cameras earlier in the list take the free slots first.
        /// </summary>
        private void AutoExpectIsEnabled()
        {
            foreach (var knownCameraViewModel in CameraList)
            {
                if (_noOfExpected < _maxCameraTabs)
                {
                    if (_cameraEventGroup.AutoExpect.Data)
                    {
                        if (!knownCameraViewModel.IsExpected)
                        {
                            if (knownCameraViewModel.CameraIsUsb)
                            {
                                _noOfExpected++;
                                knownCameraViewModel.IsExpected = true;
                            }
                        }
                    }
                }
            }
        }

        private void OnExpectedChange(object sender, PropertyChangedEventArgs e)
        {
            var vm = sender as KnownCameraViewModel;
            if (vm == null)
            {
                return;
            }

            // The proxy's IsExpected decides whether the ID is added, without duplicates, or
            // removed. The list is then assigned back to Data so the stored value is updated.
            if (e.PropertyName == "IsExpected")
            {
                var list = _cameraEventGroup.ExpectedCameraList.Data;
                if (vm.CameraProxy.IsExpected)
                {
                    if (!list.Contains(vm.CameraProxy.Id))
                    {
                        list.Add(vm.CameraProxy.Id);
                    }
                }
                else
                {
                    list.Remove(vm.CameraProxy.Id);
                }

                _cameraEventGroup.ExpectedCameraList.Data = list;
            }

        }

        private void OnOpen(CameraProxy cameraProxy)
        {
        }

        private void OnClose(CameraProxy cameraProxy)
        {
        }

        public void OnAddIpCamera()
        {
            AddIpCamera();
        }

        private void AddIpCamera()
        {
            // The dialog starts from an empty network camera, and the camera is added only through
            // the callback.
            var vm = new EditCameraProxyViewModel(new NetworkCamera("", ""), proxy =>
            {
                AddCamera(proxy.Name, proxy.IpAddress);
            });

            _windowManager.ShowDialogAsync(vm);
        }

        private void AddCamera(string name, string ipAddress)
        {
            // The IP camera is persisted first, then registered with the manager, so it is
            // restored by the constructor on the next start.
            var list = _cameraEventGroup.IpCameraList.Data;
            list.Add(new Tuple<string, string>(name, ipAddress));
            _cameraEventGroup.IpCameraList.Data = list;

            _cameraManager.AddIpCamera(name, ipAddress);
        }

        private void OnRemove(CameraProxy cameraProxy)
        {
            var list = _cameraEventGroup.IpCameraList.Data;
            var index = -1;
            var i = 0;
            // The index is overwritten on each match, so with two entries sharing an address only
            // the later one is removed.
            foreach (var info in list)
            {
                if (info.Item2 == cameraProxy.IpAddress)
                {
                    index = i;
                }
                i++;
            }
            if (index >= 0)
            {
                list.RemoveAt(index);
            }
            _cameraEventGroup.IpCameraList.Data = list;

            // The camera's ID is also removed from the expected list before the manager drops the
            // proxy.
            var cameraIds = _cameraEventGroup.ExpectedCameraList.Data;
            cameraIds.Remove(cameraProxy.Id);
            _cameraEventGroup.ExpectedCameraList.Data = cameraIds;

            _cameraManager.RemoveIpCamera(cameraProxy);
        }

        private void UpdateShowNoCameraText(object sender, NotifyCollectionChangedEventArgs args)
        {
            NotifyOfPropertyChange("ShowNoCameraText");
        }

        public bool ShowNoCameraText => CameraList.Count == 0;

        public bool AutoExpect
        {
            get => _cameraEventGroup.AutoExpect.Data;
            set
            {
                _cameraEventGroup.AutoExpect.Data = value;
                NotifyOfPropertyChange(() => AutoExpect);
            }
        }

        private int NoOfExpected
        {
            get => _noOfExpected;
            set
            {
                _noOfExpected = value;
                // At the cap every entry's switch is disabled, including already expected ones.
                // For example, a count of 4 gives false and 3 gives true.
                var enableExpectedSwitch = _noOfExpected < _maxCameraTabs;
        
                foreach (var knownCameraViewModel in CameraList)
                {
                    knownCameraViewModel.IsExpectedEnabled = enableExpectedSwitch;
                }
            }
        }
        public string CameraListLabel => Strings.Lookup("Camera", "Cameras");
        public string NoCamerasText => Strings.Lookup("Camera", "No cameras found");
        public string AddButtonText => Strings.Lookup(
            "Camera", 
            "Add Network Camera...");
        public string AddButtonToolTip => Strings.Lookup(
            "Camera", 
            "IP cameras need to be created manually");

        public string AutoExpectText => Strings.Lookup(
            "Camera", 
            "Auto Expect");
        public string AutoExpectToolTip => Strings.Lookup(
            "Camera", 
            "Automatically expect detected cameras\nIf available Tabs");
    }
}
