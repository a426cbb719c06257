using Caliburn.Micro;
using InSight.EventGroups;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using P1WindowsFoundation;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;
using System.Windows;
using System;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Collections.Generic;
using System.Windows.Interop;

namespace InSight.UiStatusBar
{
    class MessageItem : PropertyChangedBase
    {
        string _messageText;
        bool _isCompleted;
        long _durationMs;

        public MessageItem(int id, long startMs, string message, bool isCompleted)
        {
            Id = id;
            MessageText = message;
            IsCompleted = isCompleted;
            StartMs = startMs;
        }

        #region Properties

        /// <summary>
        /// Message displayed in message box
        /// </summary>
        public string MessageText
        {
            get
            {
                return _messageText;
            }

            set
            {
                Set(ref _messageText, value);
            }
        }

        /// <summary>
        /// Determines what the icon on the left of the entry should be
        /// </summary>
        public bool IsCompleted
        {
            get
            {
                return _isCompleted;
            }

            set
            {
                Set(ref _isCompleted, value);
            }
        }

        /// <summary>
        /// MessageId is used to determine if the text in the status bar should be updated with additional information
        /// </summary>
        public int Id { get; }

        public long StartMs { get; }

        public long DurationMs
        {
            get
            {
                return _durationMs;
            }
            set
            {
                Set(ref _durationMs, value);
                // Duration is computed from DurationMs, so its binding must be refreshed by hand.
                NotifyOfPropertyChange("Duration");
            }
        }

        public string StartTime
        {
            get
            {
                // For example, 12345 ms is shown as "12.345" seconds, relative to the status bar
                // reference time.
                var retVal = (float)StartMs;
                retVal /= 1000;
                return retVal.ToString("0.000");
            }
        }

        public string Duration
        {
            get
            {
                // A zero duration shows blank, so unfinished and instant items have no duration
                // text.
                if (_durationMs == 0)
                {
                    return "";
                }

                var retVal = (float)_durationMs;
                retVal /= 1000;
                return retVal.ToString("0.000");
            }
        }


        #endregion
    }

    class UiStatusBarViewModel : UiWindow, IDataEventHandler
    {
        private ProjectEventGroup _projectEventGroup;
        private DataEventDispatcher _dispatcher;
        private ListBox? _messageListBox = null;
        int _lastId = 0;

        public BindableCollection<MessageItem> Messages { get; } = new BindableCollection<MessageItem>();
        public string ClearText { get; set; } = Strings.Lookup("Generic", "Clear");

        public TitleBarViewModel TitleBar { get; private set; }

        private Dictionary<int, MessageItem> _messageList = new Dictionary<int, MessageItem>();

        public UiStatusBarViewModel(IPreviewKeyboardHandler keyboardHandler, ProjectEventGroup projectEventGroup) : base("Status", "Status", keyboardHandler)
        {
            _projectEventGroup = projectEventGroup;
            // Events are marshalled to the dispatcher of the creating thread, so HandleDataEvent
            // runs on the UI thread.
            _dispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);

            _projectEventGroup.StatusBarQueueUpdated.Subscribe(_dispatcher);

            //  when we are created for the first time, add a "better late than never" boot message
            Messages.Add(new MessageItem(0, 0, Strings.Lookup("StatusBar", "InSight started"), true));
        }

        /// <summary>
        /// At most 500 rows are kept; the oldest are dropped first.
        /// </summary>
        int maxEntries = 500; //  for performance reasons we don't want to store too many messages 

        // This needs to be loaded in the view rather than content control so we can filter out double click events
        protected override void OnViewAttached(object view, object context)
        {
            base.OnViewAttached(view, context);

            var startupLocation = view as UiStatusBarView;
            if(startupLocation != null)
            {
                startupLocation.SourceInitialized += myClass_SourceInitialized;
            }
        }

        private void myClass_SourceInitialized(object? sender, EventArgs e)
        {
            // The hook can only be added after SourceInitialized, because the window has no handle
            // before then.
            HwndSource.FromHwnd(new WindowInteropHelper(Window).Handle).AddHook(WndProc);
        }

        #region double click titlebar filtering
        private int WM_NCLBUTTONDBLCLK => 0x00A3;

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // Marking a non-client double click as handled stops the title-bar double click from
            // maximizing or restoring the window.
            if (msg == WM_NCLBUTTONDBLCLK)
            {
                handled = true;
            }

            return IntPtr.Zero;
        }
        #endregion

        protected override void OnViewLoaded(object view)
        {
            var titleBarViewModel = new TitleBarViewModel(this, () => { TryCloseAsync(); }, false);
            // Minimize is hidden in this window's title bar.
            titleBarViewModel.MinimizeButtonVisibility = Visibility.Collapsed;
            TitleBar = titleBarViewModel;

            NotifyOfPropertyChange<TitleBarViewModel>(() => TitleBar);

            var window = view as UiStatusBarView;
            if(window != null)
            {
                _messageListBox = window.MessageListBox;
            }

            base.OnViewLoaded(view);
        }

        /// <summary>
        /// Drains the whole shared queue each time, so one event handles any number of queued
        /// messages. The lock is held only while dequeuing.
        /// </summary>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            while (true)
            {
                StatusMessage? message = null;
                lock (_projectEventGroup.StatusBarQueue)
                {
                    if (_projectEventGroup.StatusBarQueue.Count > 0)
                    {
                        message = _projectEventGroup.StatusBarQueue.Dequeue();
                    }
                }

                if(message == null)
                {
                    break;
                }

                // Trimming removes rows from Messages but not from _messageList, so a later
                // completion can update an entry that is no longer shown.
                while(Messages.Count >= maxEntries)
                {
                    Messages.RemoveAt(0);
                }

                bool foundEntry = false;
                //  see if this is closing one of the message pairs, if so there should be an existing message
                var id = message.Id;
                // A completion whose start was never seen, or was cleared, is added below as a new
                // row with its own id.
                if (id != 0 && _messageList.ContainsKey(id))
                {
                    //  this is a closing message, so let's update the already displayed message
                    _messageList[id].MessageText = message.MessageText;
                    _messageList[id].IsCompleted = message.IsComplete;
                    _messageList[id].DurationMs = message.DurationMs;
                    foundEntry = true;

                    _messageList[id].IsCompleted = message.IsComplete;

                    // With foundEntry set, the branch below is skipped, so a matched completion
                    // never adds a row.
                    id = 0; //  change to 0 so we can allow it being added to the list below
                }

                if (!foundEntry)
                {
                    // Empty texts are dropped and not paired.
                    if (message.MessageText != "")
                    {
                        var i = new MessageItem(id, message.StartMs, message.MessageText, message.IsComplete);
                        i.DurationMs = message.DurationMs;

                        //  make sure we don't add a 0 pair id to the message list
                        if (id != 0)
                        {
                            _messageList.Add(id, i);
                        }

                        Messages.Add(i);
                        _messageListBox?.ScrollIntoView(i);

                        _lastId = message.Id;
                    }
                }

            }
        }

        public void OnClear()
        {
            // Clearing also forgets pairings, so completions of activities still running appear as
            // new rows.
            Messages.Clear();
            _messageList.Clear();
        }
    }
}
