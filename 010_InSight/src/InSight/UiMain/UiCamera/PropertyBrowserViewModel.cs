/*
 * Builds and maintains a grouped, searchable list of property editors for one camera reached
 * through a CameraProxy. Open starts a background STA thread that registers for disconnect and
 * per-property notifications. That thread forwards each event to the dispatcher of the thread that
 * called Open. LoadProperties then reads every property spec, chooses an editor view model by
 * value mapper or value type, and sorts the editors into groups by a padded key. Notify routes
 * property events to matching editors and raises the browser's own events, closing the browser
 * when a camera event arrives while disconnected. Group expansion can be mirrored across browsers
 * through a shared settings set, with a flag that stops changes from echoing back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera;
using InSight.UiMain.UiCamera.Properties;
using P1.CameraSdk;
using P1WindowsFoundation.KeyboardManager;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using EventType = P1.CameraSdk.EventType;
using Strings = P1Infrastructure.Localization.Strings;

namespace InSight.UiMain.UiCamera
{
    internal class PropertyBrowserViewModel : PropertyChangedBase
    {
        /// <summary>
        /// Raised with IsConnected after Open, after Close and after every camera event handled in
        /// Notify.
        /// </summary>
        public event System.Action<bool>? ConnectedEvent;
        /// <summary>
        /// Raised only for notifications about the histogram-updated property id, carrying that id.
        /// </summary>
        public event System.Action<uint>? MessageEvent;
        /// <summary>
        /// Raised for every property notification that carries an id, after the matching editors
        /// have been notified.
        /// </summary>
        public event System.Action<uint>? PropertyChangeEvent;

        /// <summary>
        /// False if the proxy is missing or reports that it is not connected.
        /// </summary>
        public bool IsConnected => _cameraProxy != null && _cameraProxy.Connected;

        public IObservableCollection<PropertyGroupViewModel> GroupList { get; set; } = new BindableCollection<PropertyGroupViewModel>();

        public bool EnableAccess { get; } = true;

        /// <summary>
        /// Read in Open to fill in the proxy's serial number when it is empty.
        /// </summary>
        private const uint DeviceSerialNumberPropertyId = 3;
        /// <summary>
        /// Notify raises MessageEvent when a notification carries this id.
        /// </summary>
        private const uint HistogramUpdatedPropertyId = 1206;
        /// <summary>
        /// LoadProperties sets this property to 1 before building the editors.
        /// </summary>
        private const uint HistogramUpdateEnablePropertyId = 1027297;

        /// <summary>
        /// Keyed by padded group label, then an eight-digit display index, then the property name.
        /// Sorting the keys therefore orders editors by group and then by display index. A
        /// duplicate key makes Add throw inside the per-property try, so that editor is logged and
        /// skipped.
        /// </summary>
        private readonly Dictionary<string,PropertyViewModel> _propertyList = new Dictionary<string,PropertyViewModel>();
        private readonly CameraProxy _cameraProxy;
        private readonly IPreviewKeyboardHandler? _keyboardHandler;
        private readonly IWindowManager _windowManager;
        /// <summary>
        /// True while a change from the shared settings set is being applied.
        /// OnGroupPropertyChanged uses it to avoid pushing the same change back.
        /// </summary>
        private bool _isApplyingSharedExpansion;

        private bool _showDisabledProperties;
        /// <summary>
        /// Copied to each editor only when the editor is created. Changing it later does not affect
        /// editors that already exist.
        /// </summary>
        private bool _showInfoButton = true;
        /// <summary>
        /// When false, LoadProperties lists only groups whose name contains "::". It is read only
        /// there, so a change takes effect at the next Open.
        /// </summary>
        private bool _showAllGroups = false;

        private PropertyUserLevel _userLevel = PropertyUserLevel.Beginner;
        /// <summary>
        /// Display names of every user level in enum order, falling back to the enum name when no
        /// display name exists.
        /// </summary>
        private readonly List<string> _userLevels = [];

        private string _searchText = "";
        private InSight.UiMain.UiAerial.CameraSettingsSet? _cameraSettingsSet;
        /// <summary>
        /// Groups to show expanded after the next load when no shared settings set is attached.
        /// Close refills it, and SetExpandedGroups replaces it.
        /// </summary>
        private List<string> _expandedGroups = new List<string>();
        /// <summary>
        /// Empty means every property the camera reports is loaded. The sequence is stored as given
        /// and enumerated only in LoadProperties.
        /// </summary>
        private IEnumerable<uint> _propertyIds = [];

        /// <summary>
        /// When open is true, the browser connects and loads immediately, so Open runs on the
        /// constructing thread and captures that thread's dispatcher.
        /// </summary>
        public PropertyBrowserViewModel(IPreviewKeyboardHandler keyboardHandler, IWindowManager windowManager, CameraProxy cameraProxy, bool open = true, bool enableAccess = true)
        {
            _cameraProxy = cameraProxy;
            _keyboardHandler = keyboardHandler;
            _windowManager = windowManager;
            EnableAccess = enableAccess;

            foreach (PropertyUserLevel userLevel in Enum.GetValues(typeof(PropertyUserLevel)))
            {
                if (_userLevelNames.ContainsKey(userLevel)) _userLevels.Add(_userLevelNames[userLevel]);
                else _userLevels.Add(userLevel.ToString());
            }

            if (open) Open();
        }

        /// <summary>
        /// Takes effect only at the next LoadProperties, meaning the next Open.
        /// </summary>
        public void SetPropertyIds(IEnumerable<uint> propertyIds)
        {
            _propertyIds = propertyIds;
        }

        public void SetExpandedGroups(IEnumerable<string> groups)
        {
            _expandedGroups.Clear();
            foreach (var group in groups) _expandedGroups.Add(group);
        }

        /// <summary>
        /// Passing the same instance again does nothing. Passing null detaches from the previous
        /// set, after which expansion falls back to the local remembered list.
        /// </summary>
        public void SetSharedExpansionState(InSight.UiMain.UiAerial.CameraSettingsSet? cameraSettingsSet)
        {
            if (ReferenceEquals(_cameraSettingsSet, cameraSettingsSet)) return;

            if (_cameraSettingsSet != null)
                _cameraSettingsSet.GroupExpansionChangedEvent -= OnSharedGroupExpansionChanged;

            _cameraSettingsSet = cameraSettingsSet;

            if (_cameraSettingsSet != null)
                _cameraSettingsSet.GroupExpansionChangedEvent += OnSharedGroupExpansionChanged;
        }

        /// <summary>
        /// A browser that is already open is closed first. With restoreGroups true, Close skips
        /// storing the current expansion, so the list from SetExpandedGroups or an earlier Close is
        /// reused. With false, the current expansion is captured first. The thread starts before
        /// LoadProperties so the dispatcher is set before any group handler can need it. Any
        /// exception stops the thread and leaves _isOpen false.
        /// </summary>
        public void Open(bool restoreGroups = true)
        {
            try
            {
                if (_isOpen)
                    Close(!restoreGroups);


                StartThread();
                LoadProperties();
                NotifyOfPropertyChange(nameof(IsConnected));
                ConnectedEvent?.Invoke(IsConnected);
                // The serial number is read from the camera only when the proxy has none. A null
                // value or null string leaves it empty.
                if (string.IsNullOrEmpty(_cameraProxy.SerialNo))
                {
                    PropertyValue value = _cameraProxy.Camera.Property(DeviceSerialNumberPropertyId);
                    if (value != null)
                    {
                        if (value.StringValue != null)
                        {
                            _cameraProxy.SetSerialNo(value.StringValue);
                        }
                    }
                }

                StatusText = $"Connected: {_cameraProxy?.Connected}";
                // Set only after every step succeeded, so a failed Open does not make the next
                // Open call Close.
                _isOpen = true;
            }
            catch(Exception e)
            {
                Logger.LogInformation("Unable to open camera. " + e.Message);
                StopThread();
                StatusText = $"Unable to open camera: {_cameraProxy?.Connected}";
            }
        }
        /// <summary>
        /// Unsubscribes before clearing GroupList so the removed groups no longer call back into
        /// this browser. Expansion must be captured before the clear, since it is read from the
        /// live groups. StopThread only signals the worker and does not wait for it.
        /// </summary>
        public void Close(bool storeExpandedGroups = true)
        {
            StopThread();
            UnsubscribeGroups();
            if (storeExpandedGroups)
            {
                _expandedGroups.Clear();
                foreach( var group in GroupList)
                {
                    if (group.IsExpanded)  _expandedGroups.Add(group.GroupName);
                }
            }
            GroupList.Clear();
            _propertyList.Clear();
            NotifyOfPropertyChange(nameof(IsConnected));
            ConnectedEvent?.Invoke(IsConnected);
            StatusText = $"Connected: {_cameraProxy?.Connected}";
            _isOpen = false;
        }

        #region Thread

        /// <summary>
        /// Captures the dispatcher of the calling thread. Every notification is later handled on
        /// that thread, so Open must run on the UI thread that owns GroupList.
        /// </summary>
        private void StartThread()
        {
            _dispatcher = Dispatcher.CurrentDispatcher;
            _priority = DispatcherPriority.Normal;

            _isThreadRunning = true;
            _thread = new Thread(NotificationThreadMain);
            _thread.Name = "PropertyBrowserNotificationThread";
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Priority = ThreadPriority.Normal;
            _thread.IsBackground = true;
            _thread.Start();
        }
        /// <summary>
        /// Clearing the flag alone may not end the loop while the listener is blocked waiting, so
        /// the listener is also woken.
        /// </summary>
        private void StopThread()
        {
            _isThreadRunning = false;
            _listener?.WakeUpWaitingThread();
        }

        /// <summary>
        /// Registers for disconnect events and for every property id the camera reports, even when
        /// SetPropertyIds limited the editors. Each event is forwarded to the captured dispatcher
        /// and is never handled on this thread. The listener is published in _listener so
        /// StopThread can wake it.
        /// </summary>
        private void NotificationThreadMain()
        {
            Listener listener = new Listener();
            _listener = listener;
            listener.EnableNotification(_cameraProxy.Camera, EventType.CameraDisconnected);
            foreach (uint propertyId in _cameraProxy.Camera.AllPropertyIds())
            {
                listener.EnableNotification(_cameraProxy.Camera, propertyId, false);
            }

            int cnt = 0;
            while (_isThreadRunning)
            {
                INotificationEvent? @event = listener.WaitForNotification(0);
                if (@event != null)
                {
                    if (@event.IsCameraEvent)
                    {
                        if (_cameraProxy.Connected)
                        {
                            _isThreadRunning = false;
                        }
                    }
                    if (!@event.PropertyId.HasValue) Logger.LogInformation("{0}: Notify PropertyId=null", cnt++);
                    // The event variable is declared inside the loop, so each queued lambda
                    // captures its own event rather than the latest one.
                    _ = _dispatcher.BeginInvoke(_priority, () => { Notify(@event); });
                }
                else
                {
                    Logger.LogInformation("PropertyBrowser: Notification is null, we probably terminate");
                }
            }
            listener.Dispose();
            // Clears _listener only if it still holds this listener, so a listener published by a
            // newer thread from a later Open is not erased.
            Interlocked.CompareExchange(ref _listener, null, listener);
        }

        private Thread? _thread;
        private bool _isThreadRunning = false;
        private Listener? _listener;
        private Dispatcher? _dispatcher;
        private DispatcherPriority _priority;

        #endregion

        /// <summary>
        /// Runs on the dispatcher thread. Every editor whose PropertyId equals the event's id is
        /// notified.
        /// </summary>
        private void Notify(INotificationEvent notificationEvent)
        {
            if (notificationEvent.IsPropertyEvent)
            {
                foreach (PropertyViewModel model in _propertyList.Values)
                {
                    if (model.PropertyId == notificationEvent.PropertyId)
                    {
                        model.Notify(notificationEvent);
                    }
                }

                if (notificationEvent.PropertyId.HasValue)
                {
                    PropertyChangeEvent?.Invoke(notificationEvent.PropertyId.Value);
                }
            }
            else if (notificationEvent.IsCameraEvent)
            {
                // A camera event that arrives while the proxy reports disconnected tears the
                // browser down through Close, which also stores the expansion.
                if (!_cameraProxy.Connected)
                {
                    Close();
                }
                ConnectedEvent?.Invoke(IsConnected);
            }

            // A null PropertyId compares unequal to the constant, so .Value below is reached only
            // when an id is present.
            if (notificationEvent.PropertyId == HistogramUpdatedPropertyId)
            {
                MessageEvent?.Invoke(notificationEvent.PropertyId.Value);
            }
        }

        /// <summary>
        /// Rebuilds every editor and group from the camera specs. A spec that is null or throws is
        /// logged and skipped. Group assembly and the SortedDictionary Add are outside the
        /// per-property try, so a duplicate group key throws out of this method to the catch in
        /// Open.
        /// </summary>
        private void LoadProperties()
        {
            UnsubscribeGroups();
            GroupList.Clear();
            SortedDictionary<string, PropertyGroupViewModel> properties = []; // groups with global sort order in the dictionary key string
            if (_cameraProxy?.Camera == null)
            {
                StatusText = "Could not load properties";
                return;
            }
            // The result of this write is discarded, so a failure does not stop the load.
            PropertyValue propValue1 = new PropertyValue(PropertyType.Int64) { IntValue = 1 };
            _ = _cameraProxy.Camera.SetProperty(HistogramUpdateEnablePropertyId, propValue1);

            IEnumerable<uint> propertyIds = _propertyIds;
            if (propertyIds.Any() == false)
            {
                propertyIds = _cameraProxy.Camera.AllPropertyIds();
            }
            foreach (uint propertyId in propertyIds)
            {
                try
                {
                    PropertySpec spec = _cameraProxy.Camera.PropertySpec(propertyId);
                    if (spec == null)
                    {
                        Logger.LogWarning("Unable to get spec from propertyId {0}", propertyId);
                        continue;
                    }

                    string name = spec.Name;
                    string label = spec.GroupName;
                    uint index = spec.DisplayIndex;

                    // Pads each braced number of one to six digits to seven digits so keys sort
                    // numerically. For example, {7} becomes 0000007 and {12} becomes 0000012, so 7
                    // now sorts before 12. Each pattern matches an exact digit count, so a number
                    // already padded is not matched again by a later pattern.
                    label = Regex.Replace(label, @"\{([0-9])\}", @"\{000000$1\}");
                    label = Regex.Replace(label, @"\{([0-9][0-9])\}", @"\{00000$1\}");
                    label = Regex.Replace(label, @"\{([0-9][0-9][0-9])\}", @"\{0000$1\}");
                    label = Regex.Replace(label, @"\{([0-9][0-9][0-9][0-9])\}", @"\{000$1\}");
                    label = Regex.Replace(label, @"\{([0-9][0-9][0-9][0-9][0-9])\}", @"\{00$1\}");
                    label = Regex.Replace(label, @"\{([0-9][0-9][0-9][0-9][0-9][0-9])\}", @"\{0$1\}");
                    // Display index 5 becomes 00000005, so within one label it sorts before index
                    // 12 (00000012).
                    string key = label + index.ToString("D8") + name;

                    // create ViewModel which works based on propertyValue type, or based on a dropdown list
                    PropertyViewModel? model = null;

                    // A value mapper takes priority over the value type, so any mapped property
                    // gets a dropdown editor.
                    if (spec.ValueMapper != null)
                    {
                        model = new PropertyListViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                    }
                    else switch (spec.Value.Type)
                        {
                            case PropertyType.Unsupported:
                                model = new PropertyUnsupportedViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;

                            case PropertyType.Bool:
                                model = new PropertyBoolViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;

                            case PropertyType.Int32:
                            case PropertyType.Int64:
                            case PropertyType.UInt32:
                            case PropertyType.UInt64:
                                model = new PropertyIntViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;

                            case PropertyType.Float:
                                model = new PropertyFloatViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;

                            case PropertyType.String:
                                model = new PropertyTextViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;

                            case PropertyType.Blob:
                            case PropertyType.Size:
                            case PropertyType.Rect:
                            case PropertyType.Rotation:
                            case PropertyType.Point:
                                model = new PropertyUnsupportedViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;

                            default:
                                model = new PropertyUnsupportedViewModel(_keyboardHandler, _windowManager, _cameraProxy.Camera, propertyId);
                                break;
                        }

                    model.ShowInfoButton = _showInfoButton;
                    _propertyList.Add(key, model);
                }
#pragma warning disable CA1031
                catch (Exception ex)
#pragma warning restore CA1031
                {
                    Logger.LogWarning(ex, "Unable to get spec from propertyId {0}", propertyId);
                }
            }

            // Editors in one group only land together if their keys sort consecutively, because a
            // new group starts each time the group name changes.
            List<string> sort = new List<string>(_propertyList.Keys);
            sort.Sort();

            PropertyGroupViewModel? pgInstance = null;
            string groupName = "";
            foreach (var item in sort)
            {
                // A group is created whenever the current item's group name differs from the
                // previous item's. Interleaved names therefore produce a second group with the
                // same key, and that Add throws.
                if (pgInstance == null || groupName != _propertyList[item].PropertyGroup)
                {
                    groupName = _propertyList[item].PropertyGroup;
                    // The display id removes braced numbers and turns backslashes into " : ". For
                    // example, "{2}A\B" becomes "A : B".
                    string id = Regex.Replace(Regex.Replace(groupName, @"\{[0-9]+\}", ""), @"\\", " : ");
                    pgInstance = new PropertyGroupViewModel(id);
                    string itemKey = id;
                    // The SortedDictionary key is the first braced number in the raw group name,
                    // such as "{2}", or the display id when the name has none.
                    Match match = Regex.Match(groupName, @"\{[0-9]+\}");
                    if (match.Success)
                        itemKey = match.Groups[0].Value;

                    properties.Add(itemKey, pgInstance);
                }

                pgInstance.PropertyList.Add(_propertyList[item]);
            }

            foreach (var kvp in properties)
            {
                if(_showAllGroups || kvp.Value.GroupName.Contains("::"))
                {
                    GroupList.Add(kvp.Value);
                    // Expansion is restored before the handler is attached, so restoring does not
                    // push a change to the shared settings set.
                    kvp.Value.IsExpanded = IsGroupExpanded(kvp.Value.GroupName);
                    kvp.Value.PropertyChanged += OnGroupPropertyChanged;
                }
            }

            // Each load resets the level to Basic and hides disabled properties. These setters are
            // what push the level and flag to the new editors.
            UserLevel = _userLevelNames[PropertyUserLevel.Beginner];
            ShowDisabledProperties = false;
        }

        /// <summary>
        /// A shared settings set, when attached, takes priority over the locally remembered list.
        /// </summary>
        private bool IsGroupExpanded(string groupName)
        {
            if (_cameraSettingsSet != null)
                return _cameraSettingsSet.IsGroupExpanded(groupName);

            return _expandedGroups.Contains(groupName);
        }

        private void UnsubscribeGroups()
        {
            foreach (var group in GroupList)
                group.PropertyChanged -= OnGroupPropertyChanged;
        }

        /// <summary>
        /// Forwards only IsExpanded changes, and skips them while a shared change is being applied.
        /// Search, ExpandAll and CollapseAll also pass through here, so they are mirrored to other
        /// browsers.
        /// </summary>
        private void OnGroupPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != nameof(PropertyGroupViewModel.IsExpanded))
                return;

            if (_isApplyingSharedExpansion)
                return;

            if (sender is PropertyGroupViewModel group)
                _cameraSettingsSet?.SetGroupExpanded(group.GroupName, group.IsExpanded, this);
        }

        /// <summary>
        /// Ignores changes this browser made itself. The change is applied through the captured
        /// dispatcher, so before the first StartThread _dispatcher is null and the change is
        /// dropped.
        /// </summary>
        private void OnSharedGroupExpansionChanged(string groupName, bool isExpanded, object? source)
        {
            if (ReferenceEquals(source, this))
                return;

            _dispatcher?.BeginInvoke(DispatcherPriority.Background, () =>
            {
                ApplySharedGroupExpansion(groupName, isExpanded);
            });
        }

        /// <summary>
        /// Updates only the first group with that name. The flag is reset in finally so an
        /// exception from a handler cannot leave echo suppression on.
        /// </summary>
        private void ApplySharedGroupExpansion(string groupName, bool isExpanded)
        {
            foreach (var group in GroupList)
            {
                if (group.GroupName != groupName)
                    continue;

                _isApplyingSharedExpansion = true;
                try
                {
                    group.IsExpanded = isExpanded;
                }
                finally
                {
                    _isApplyingSharedExpansion = false;
                }

                break;
            }
        }

        /// <summary>
        /// The setter matches display names first and enum names second. For example, "Advanced"
        /// and "Expert" both select Expert. An unknown string leaves the level unchanged, but it is
        /// still pushed to every editor and visibility is recomputed.
        /// </summary>
        public string UserLevel
        {
            get => _userLevelNames.ContainsKey(_userLevel) ? _userLevelNames[_userLevel] : _userLevel.ToString();
            set
            {
                bool found = false;
                foreach (var kvp in _userLevelNames)
                {
                    if (kvp.Value == value)
                    {
                        _userLevel = kvp.Key;
                        found = true;
                        break;
                    }
                }
                if (found == false)
                {
                    foreach (PropertyUserLevel level in Enum.GetValues(typeof(PropertyUserLevel)))
                    {
                        if (level.ToString() == value)
                        {
                            _userLevel = level;
                            break;
                        }
                    }
                }

                foreach (var group in GroupList)
                {
                    foreach (var prop in group.PropertyList)
                    {
                        prop.BrowserUserLevel = _userLevel;
                    }

                    group.UpdateVisibility();
                }

                NotifyOfPropertyChange();
            }
        }
        public List<string> UserLevels => _userLevels;

        public string SearchText
        {
            get => _searchText;
            set
            {
                // Set returns true only for a new value, so assigning the same text does not
                // filter again.
                if (Set(ref _searchText, value))
                    Search(_searchText);
            }
        }

        /// <summary>
        /// Empty text makes every editor visible again without changing group expansion. Otherwise
        /// it does a case-insensitive substring match on the property name. Each group is expanded
        /// if it has at least one match and collapsed if it has none; for example, "gain" matches
        /// "Gain Mode".
        /// </summary>
        private void Search(string searchText)
        {
            Logger.LogInformation("Search for " + searchText);
            if (searchText == "")
            {
                foreach (var group in GroupList)
                {
                    foreach (var item in group.PropertyList)
                    {
                        item.IsVisibleFromFilter = true;
                    }
                }
            }
            else
            {
                foreach (var group in GroupList)
                {
                    int count = 0;
                    foreach (var item in group.PropertyList)
                    {
                        if (item.PropertyName.Contains(searchText, StringComparison.OrdinalIgnoreCase))
                        {
                            item.IsVisibleFromFilter = true;
                            count++;
                        }
                        else
                        {
                            item.IsVisibleFromFilter = false;
                        }
                    }

                    if (count > 0)
                        group.IsExpanded = true;
                    else
                        group.IsExpanded = false;
                }
            }
        }

        /// <summary>
        /// Raises no change notification itself. It pushes the flag to every editor currently in
        /// GroupList.
        /// </summary>
        public bool ShowDisabledProperties
        {
            get => _showDisabledProperties;
            set
            {
                _showDisabledProperties = value;
                foreach (PropertyGroupViewModel group in GroupList)
                {
                    foreach (PropertyViewModel item in group.PropertyList)
                    {
                        item.VisibleIfDisabled = _showDisabledProperties;
                    }
                }
            }
        }

        public bool ShowInfoButton
        {
            get => _showInfoButton;
            // Set raises a change only when the value differs.
            set => Set(ref _showInfoButton, value);
        }

        public bool ShowAllGroups
        {
            get => _showAllGroups;
            // Read only in LoadProperties, so reopen the browser for a change to show.
            set => Set(ref _showAllGroups, value);
        }

        #region Browser Button Support
        public void ExpandAll()
        {
            foreach (var group in GroupList)
            {
                group.IsExpanded = true;
            }
        }

        public void CollapseAll()
        {
            foreach (var group in GroupList)
            {
                group.IsExpanded = false;
            }
        }

        public void ClearSearchText()
        {
            SearchText = string.Empty;
        }
        #endregion

        #region Strings

        /// <summary>
        /// Write-only. Each message is prefixed with the proxy id before going to the status bar.
        /// </summary>
        public string StatusText
        {
            set
            {
                InSight.UiStatusBar.StatusBar.Status(_cameraProxy.GetId() + " " + value, 10);
            }
        }

        public string SearchLabel => $"{Strings.Lookup("Camera", "Search")}:";
        public string AccessLabel => $"{Strings.Lookup("Camera", "Access")}:";

        public string ExpandAllToolTip => Strings.Lookup("Camera", "Expand all groups");

        public string CollapseAllToolTip => Strings.Lookup("Camera", "Collapse all groups");

        public string ClearSearchTextToolTip => Strings.Lookup("Camera", "Clear Search Text");

        /// <summary>
        /// Maps user levels to their display names. The constructor and the UserLevel getter fall
        /// back to the enum name for levels missing here, but LoadProperties indexes Beginner
        /// directly.
        /// </summary>
        private static readonly Dictionary<PropertyUserLevel, string> _userLevelNames = new Dictionary<PropertyUserLevel, string>
        {
            { PropertyUserLevel.Beginner, "Basic" },
            { PropertyUserLevel.Expert, "Advanced" },
            { PropertyUserLevel.SDKEngineer, "Developer" },
            { PropertyUserLevel.Undefined, "Undefined" },
            { PropertyUserLevel.SDKInternal, "SDK"}
        };
        #endregion
        /// <summary>
        /// Decides whether Open must call Close before opening again.
        /// </summary>
        private bool _isOpen;
    }
}
