/*
 * A collapsible settings section that holds groups, can mirror its expanded state to a boolean
 * data event, and opens a context menu on a long press. When an event is supplied, a
 * DataEventDispatcher built on the constructing thread's dispatcher passes its signals to
 * HandleDataEvent, which copies the event into IsExpanded, and from then on the IsExpanded getter
 * reads the event directly. For a long press, OnMouseDown starts a background wait of 500 ms and
 * OnMouseUpOrLeave cancels it. If the wait runs out first, OnLongPress runs on the captured
 * dispatcher and opens the view's "PopupMenu" resource at the mouse position. The section is shown
 * only when its own flags allow it and at least one group is visible.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Caliburn.Micro;

namespace InSight.UiSettings
{
    using System.Threading.Tasks;
    using System.Threading;
    using P1Infrastructure.DataEvents;
    using P1Infrastructure.Localization;
    using P1Infrastructure.Logging;

    internal class SettingsSectionViewModel : SettingsItemBase<SettingsSectionView>, IDataEventHandler
    {
        public BindableCollection<SettingsGroupViewModel> GroupList { get; private set; } = new BindableCollection<SettingsGroupViewModel>();

        /// <summary>
        /// A fresh source is created for each press, and it is set back to null on release or
        /// leave.
        /// </summary>
        CancellationTokenSource _cancelLongpressToken;
        /// <summary>
        /// This element was pressed last, and the popup is placed against it.
        /// </summary>
        object _longPressTarget;
        
        public SettingsSectionViewModel(string sectionName, DataEvent<bool> isExpandedDataEvent = null)
        {           
            Title = Strings.Lookup("SettingsSection.Title", sectionName);
           
            if (isExpandedDataEvent != null)
            {
                _isExpandedDataEvent = isExpandedDataEvent;
                // The dispatcher exists only when an event is given, so DataEventHandler stays
                // null otherwise.
                DataEventHandler = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher, System.Windows.Threading.DispatcherPriority.Normal);
                _isExpandedDataEvent.Subscribe(DataEventHandler);
            }
        }

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            // Only client id 0 is acted on, and any other id is logged as a warning.
            if (clientId == 0)
            {
                // Going through the setter also writes the same value back to the event and raises
                // the property change.
                IsExpanded = _isExpandedDataEvent.Data;
            }
            else
            {
                Logger.LogWarning("Unexpected event received: {0}", dataEvent.Name);
            }
        }
        
        public DataEventDispatcher DataEventHandler { get; }

        public void AddGroup(SettingsGroupViewModel group)
        {
            GroupList.Add(group);
            NotifyOfPropertyChange(() => GroupList);
        }

        public void OnMouseDown(object sender, System.EventArgs e)
        {
            MouseButtonEventArgs args = e as MouseButtonEventArgs;

            if (args == null)
                return;

            args.Handled = false; // This allows expander to work correctly!!

            // The press must last 500 ms without a release or leave to count as a long press.
            int longPressTimeout = 500;
            _longPressTarget = sender;
            _cancelLongpressToken = new CancellationTokenSource();

            // The dispatcher is captured on the thread that handles the mouse event, so
            // OnLongPress later runs on that thread.
            System.Windows.Threading.Dispatcher currentDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher;

            Task.Factory.StartNew(() =>
            {
                // WaitOne returns true when Cancel sets the handle within the timeout, and then
                // nothing happens; it returns false on a timeout, and only then is the popup
                // opened.
                if (!_cancelLongpressToken.Token.WaitHandle.WaitOne(longPressTimeout))
                {
                    currentDispatcher.Invoke(()=>
                    {
                        OnLongPress();
                    });
                }
            }, _cancelLongpressToken.Token);
        }

        public void OnMouseUpOrLeave(object sender, System.EventArgs e)
        {
            if (_cancelLongpressToken != null)
            {
                _cancelLongpressToken.Cancel();
            }

            // Clearing the reference makes a second release or leave do nothing.
            _cancelLongpressToken = null;
        }

        public void OnLongPress()
        {
            if (_longPressTarget != null)
            {
                EnterPopup(_longPressTarget);
                // The target is cleared after use, so one press opens the menu at most once.
                _longPressTarget = null;
            }
        }

        public void EnterPopup(object sender)
        {
            // Without an attached view there is no resource to look up, so a long press is
            // ignored.
            if (_view == null)
                return;

            // FindResource throws if no resource with this key can be reached from the view.
            ContextMenu dynamicPopup = _view.FindResource("PopupMenu") as ContextMenu;
            
            dynamicPopup.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint;
            // A sender that is not a UIElement leaves the placement target null.
            dynamicPopup.PlacementTarget = sender as UIElement;
            dynamicPopup.IsOpen = true;
        }

        public override bool IsVisible
        {
            // As with groups, the section's own flags come first, and after that any single
            // visible group keeps the section shown.
            get { if (!base.IsVisible) return base.IsVisible; bool visible = false; foreach (var group in GroupList) visible |= group.IsVisible; return visible; }
            set { base.IsVisible = value; }
        }
        /// <summary>
        /// This field is the source of truth only when there is no data event, although the setter
        /// still updates it in both cases.
        /// </summary>
        bool _isExpanded = true;

        P1Infrastructure.DataEvents.DataEvent<bool> _isExpandedDataEvent;

        public bool IsExpanded
        {
            get
            {
                if (_isExpandedDataEvent != null)
                {
                    return _isExpandedDataEvent.Data;
                }
                else
                {
                    return _isExpanded;
                }
            }
            set
            {
                // The local field and its change notification are updated first, and then the
                // value is pushed to the event when there is one.
                Set(ref _isExpanded, value);
                if (_isExpandedDataEvent != null)
                {
                    _isExpandedDataEvent.Data = value;
                }
            }
        }
    }
}
