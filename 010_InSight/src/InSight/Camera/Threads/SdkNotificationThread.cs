/*
 * Watches the SDK for camera found, removed, opened and closed events on a dedicated background
 * STA thread and forwards each event to every subscriber by posting it to the dispatcher of the
 * thread that built this object. Start creates the thread, and ThreadMain creates a Listener,
 * enables the four events and loops on WaitForNotification while _isRunning is true. Stop clears
 * that flag and wakes any wait inside the listener so the loop can see it. Subscribe, Unsubscribe
 * and Signal share one SpinLock over the subscriber list. SDK errors go through ShowUserMessage.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Threading;
using P1.CameraSdk;
using P1Infrastructure.Logging;
using System.Windows;

namespace InSight.Camera.Threads
{
    internal class SdkNotificationThread
    {
        public delegate void UserMessage(string title, string message, params object[] args);
        public delegate void NotificationReceived(INotificationEvent notificationEvent);

        string _name;
        bool _isRunning;
        Thread? _thread;
        Listener? _listener;
        private Dispatcher _dispatcher;
        DispatcherPriority _priority;
        private List<NotificationReceived> _delegateList = new();

        protected SpinLock _lock = new();

        public SdkNotificationThread(string name)
        {
            _name = name ?? "SdkNotificationThread";
            // Captured here so subscriber callbacks and user messages run on the constructing
            // thread rather than on the listener thread.
            _dispatcher = Dispatcher.CurrentDispatcher;
            _priority = DispatcherPriority.Normal;
            UserMessageDelegate = null;            
        }
        public void Subscribe(NotificationReceived subscriber)
        {
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            _delegateList.Add(subscriber);
            _lock.Exit(useMemoryBarrier: false);
        }

        public void Unsubscribe(NotificationReceived subscriber)
        {
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            _delegateList.Remove(subscriber);
            _lock.Exit(useMemoryBarrier: false);
        }

        /// <summary>
        /// The lock is held while posting, so Subscribe and Unsubscribe wait until every subscriber
        /// has been queued. Each subscriber gets its own BeginInvoke and runs later on the
        /// dispatcher, after the lock is released. A subscriber removed after posting still
        /// receives an event that is already queued.
        /// </summary>
        void Signal(INotificationEvent notificationEvent)
        {
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            try
            {
                foreach (var subscriber in _delegateList)
                {
                    _dispatcher.BeginInvoke(_priority, () =>
                    {
                        subscriber(notificationEvent);
                    }
                    );
                }
            }
            finally
            {
                _lock.Exit(useMemoryBarrier: false);
            }
        }

        /// <summary>
        /// The setter is public and the getter private. When this is null, ShowUserMessage falls
        /// back to a modal warning MessageBox.
        /// </summary>
        public UserMessage? UserMessageDelegate { private get; set; }

        public bool Start()
        {
            if (_isRunning)
                return true;

            _thread = new Thread(ThreadMain);
            _thread.Name = _name;
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Priority = ThreadPriority.Normal;
            _thread.IsBackground = true;
            // The flag is set before the thread starts, so the loop in ThreadMain reads true
            // on its first pass.
            _isRunning = true;
            _thread.Start();
            return true;
        }

        public void Stop()
        {
            // Stop does not join the thread: it returns after the wake-up, and the listener is
            // disabled and disposed later by the finally block in ThreadMain on the listener
            // thread.
            if (!_isRunning)
                return;
            _isRunning = false;
            try 
            {
                _isRunning = false;
                _listener?.WakeUpWaitingThread();
            }
            catch (SdkException ex)
            {
                HandleException(ex, nameof(Stop)+"()");
            }
        }

        void ThreadMain()
        {
            try
            {
                _listener = new Listener();
                _listener.EnableNotification(SdkEventType.CameraFound);
                _listener.EnableNotification(SdkEventType.CameraRemoved);
                _listener.EnableNotification(SdkEventType.CameraOpened);
                _listener.EnableNotification(SdkEventType.CameraClosed);

                while (_isRunning)
                {
                    // Only non-null results reach subscribers; a null result just loops back to
                    // re-check _isRunning.
                    var notError = _listener.WaitForNotification(0);
                    if (notError != null)
                        Signal(notError);
                }

            }
            catch (SdkException ex)
            {
                HandleException(ex, "Thread");
            }
            finally
            {
                // These disable calls and Dispose run even after an exception in the try block,
                // when the listener was created.
                if (_listener != null)
                {
                    _listener.DisableNotification(SdkEventType.CameraFound);
                    _listener.DisableNotification(SdkEventType.CameraRemoved);
                    _listener.DisableNotification(SdkEventType.CameraOpened);
                    _listener.DisableNotification(SdkEventType.CameraClosed);
                    _listener.Dispose();
                    _listener = null;
                }
            }
        }

        protected virtual void ShowUserMessage(string title, string message, params object[] args)
        {
            // The formatted text is used for the log and the MessageBox. The delegate instead
            // receives the raw format string and args and formats them itself.
            var formatted = string.Format(message, args);
            Logger.LogInformation($"{_name}: {formatted}");

            if (UserMessageDelegate != null)
            {
                _dispatcher.BeginInvoke(_priority, () =>
                {
                    UserMessageDelegate($"{_name}:{title}", message, args);
                });
            }
            else
            {
                MessageBox.Show(formatted, $"{_name}: {title}", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        protected void HandleException(Exception exception, string title)
        {
            // For an SdkException the text shows its error code and SDK message. Any other
            // exception shows its full ToString followed by its message.
            if (exception is SdkException se)
            {
                ShowUserMessage($"{_name}: {title}", "CameraSDKException: {0}\nMessage: {1}", se.ErrorCode, se.ErrorMessage);
                return;
            }

            ShowUserMessage($"{_name}: {title}", "Exception {0}\nMessage: {1}", exception.ToString(), exception.Message);
        }
    }
}
