using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Threading;
using P1.CameraSdk;
using P1Infrastructure.Logging;

namespace InSight.Camera.Threads
{
    /// <summary>
    /// Thread that monitors a single camera for property changes.
    /// Subscribe/Unsubscribe are the public API for managing properties.
    /// All access to subscription collections is protected by a SpinLock.
    ///
    /// This thread is started only when something subscribes (camera param edit page).
    ///
    /// Callbacks are dispatched to the dispatcher thread.
    /// </summary>
    internal class CameraPropertyNotificationThread
    {
        private readonly string _name;
        private volatile bool _isRunning;
        private volatile bool _startupSucceeded;
        private Thread? _thread;
        private P1.CameraSdk.Camera? _camera;
        private Listener? _listener;
        private readonly Dispatcher _dispatcher;
        private readonly HashSet<uint> _unsupportedProperties = new();
        private readonly List<uint> _notificationList = new();
        private SpinLock _lock = new();
        private readonly Dictionary<uint, List<Action<uint>>> _subscriptions = new();
        private ManualResetEventSlim _listenerReady = new ManualResetEventSlim(false);

        public CameraPropertyNotificationThread(string name)
        {
            // A null name falls back to the class name so log lines always carry a prefix.
            _name = name ?? "CameraPropertyNotificationThread";
            // Captures the dispatcher of the constructing thread; callbacks are marshalled back to
            // it, so this must be constructed on the UI thread.
            _dispatcher = Dispatcher.CurrentDispatcher;
        }

        /// <summary>
        /// Subscribe to property changes. Stores the callback; events will be delivered when the thread runs.
        /// </summary>
        public void Subscribe(uint propertyId, Action<uint> callback)
        {
            // Callbacks for one property are kept in add order, and adding the same callback twice
            // makes it fire twice per event.
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            try
            {
                if (!_subscriptions.TryGetValue(propertyId, out var list))
                {
                    list = new List<Action<uint>>();
                    _subscriptions[propertyId] = list;
                }
                list.Add(callback);
                // Called under the lock; before the listener thread exists this returns at once
                // and the subscription is applied when the thread starts.
                UpdateListener();
            }
            finally
            {
                _lock.Exit(useMemoryBarrier: false);
            }

            // A camera set by an earlier Start that found no subscriptions is started here by the
            // first subscriber; the check runs outside the lock because Start takes the lock
            // itself.
            if (_camera != null && !_isRunning)
                Start(_camera);
        }

        /// <summary>
        /// Unsubscribe from property changes. Callback stops receiving events when removed.
        /// </summary>
        public void Unsubscribe(uint propertyId, Action<uint> callback)
        {
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            try
            {
                if (_subscriptions.TryGetValue(propertyId, out var list))
                {
                    // Removes one occurrence only, so a callback added twice must be unsubscribed
                    // twice.
                    list.Remove(callback);
                    if (list.Count == 0)
                    {
                        // Dropping the empty entry lets UpdateListener disable the SDK
                        // notification for this property.
                        _subscriptions.Remove(propertyId);
                    }
                }
                // This runs even for an unknown property id; it is harmless because it only diffs
                // the current keys against the enabled list.
                UpdateListener();
            }
            finally
            {
                _lock.Exit(useMemoryBarrier: false);
            }
        }

        /// <summary>
        /// Start the listener thread for the specified camera.
        /// </summary>
        /// <param name="camera">The camera to monitor</param>
        /// <returns>True if started successfully, false if not</returns>
        public bool Start(P1.CameraSdk.Camera camera)
        {
            // Calling again while running keeps the first camera; a different camera passed here
            // is ignored.
            if (_isRunning)
                return true;

            if (camera == null || !camera.IsOpen())
            {
                Logger.LogWarning(
                    $"{_name}: Cannot start - camera is null or not open");
                return false;
            }

            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            // The camera is remembered even when no subscriptions exist yet, so a later Subscribe
            // can start the thread.
            _camera = camera;
            bool shouldStart;
            try
            {
                shouldStart = _subscriptions.Count > 0;
            }
            finally
            {
                _lock.Exit(useMemoryBarrier: false);
            }

            if (!shouldStart)
            {
                Logger.LogDebug(
                    $"{_name}: No subscriptions registered, not starting");
                return false;
            }

            // This is set before the thread starts so that a concurrent Start returns early
            // instead of creating a second thread.
            _isRunning = true;
            _startupSucceeded = false;
            _listenerReady.Reset();

            _thread = new Thread(ThreadMain);
            _thread.Name = _name;
            // The listener thread is STA, matching the SDK notification thread.
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Priority = ThreadPriority.Normal;
            _thread.IsBackground = true;
            _thread.Start();

            // Block until the listener thread has completed its own startup. If it failed
            // (e.g. the SDK refused to create the listener for this camera), report failure
            // so the caller does not act as though live updates are active.
            _listenerReady.Wait();
            // The thread sets the event in its finally block too, so the wait always ends; this
            // flag tells success from an early failure.
            if (!_startupSucceeded)
            {
                Logger.LogWarning(
                    $"{_name}: Failed to start - the listener thread did not initialize");
                return false;
            }

            Logger.LogDebug($"{_name}: Started");
            return true;
        }

        /// <summary>
        /// Indicates whether the notification thread is currently running.
        /// </summary>
        public bool IsRunning => _isRunning;

        /// <summary>
        /// Stop the listener thread.
        /// </summary>
        public void Stop()
        {
            // Even when not running, the camera and per-camera state are dropped so a later Start
            // begins fresh.
            if (!_isRunning)
            {
                ClearCamera();
                return;
            }

            _isRunning = false;

            // Wake up the waiting thread to stop
            try
            {
                // Wakes the blocking WaitForNotification so the loop sees the cleared flag and
                // exits before Join.
                _listener?.WakeUpWaitingThread();
            }
            catch (SdkException ex)
            {
                Logger.LogWarning(
                    $"{_name}: Exception during Stop: {ex.Message}");
            }

            _thread?.Join();
            ClearCamera();
        }

        private void ClearCamera()
        {
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            try
            {
                _camera = null;
                _notificationList.Clear();
                _unsupportedProperties.Clear();
            }
            finally
            {
                _lock.Exit(useMemoryBarrier: false);
            }
        }

        /// <summary>
        /// Update the notification subscriptions based on current subscriptions. Must call when already holding the lock.
        /// </summary>
        private void UpdateListener()
        {
            // No-op until the listener thread has created the listener; ThreadMain calls this
            // again once it has.
            if (_camera == null || _listener == null)
                return;
            // Collect property IDs to enable and disable
            var enableList = new List<uint>(_subscriptions.Keys);
            foreach (uint id in enableList)
            {
                // Properties that threw once are skipped until ClearCamera, so they are not
                // retried on every subscribe.
                if (!_notificationList.Contains(id) && !_unsupportedProperties.Contains(id))
                {
                    try
                    {
                        _listener.EnableNotification(_camera, id, false);
                        _notificationList.Add(id);
                    }
                    catch (SdkException ex)
                    {
                        _unsupportedProperties.Add(id);
                        Logger.LogWarning(
                            $"{_name}: Property {id} is not supported by the camera ({ex.ErrorCode}) - ignored");
                    }
                }
            }
            // Iterates a copy because entries are removed from the list inside the loop.
            foreach (uint id in new List<uint>(_notificationList))
            {
                if (!enableList.Contains(id))
                {
                    // The id is removed before the SDK call, so a failed disable still counts as
                    // disabled.
                    _notificationList.Remove(id);
                    try
                    {
                        _listener.DisableNotification(_camera, id, false);
                    }
                    catch (SdkException ex)
                    {
                        Logger.LogWarning(
                            $"{_name}: Unable to disable notification for property {id} ({ex.ErrorCode})");
                    }
                }
            }
        }

        private void ThreadMain()
        {
            try
            {
                _listener = new Listener();

                // Camera disconnection is always monitored - thread exits when
                // the camera goes away, regardless of per-property subscriptions.
                bool lockTaken = false;
                _lock.Enter(ref lockTaken);
                try
                {
                    // The caller of Start has already checked the camera is non-null and open.
                    _listener.EnableNotification(_camera!, EventType.CameraDisconnected);

                    // Apply all subscriptions accumulated before thread started
                    UpdateListener();
                }
                finally
                {
                    _lock.Exit(useMemoryBarrier: false);
                }

                _startupSucceeded = true;
                _listenerReady.Set();
                // The count is read outside the lock, so it is for logging only.
                Logger.LogDebug($"{_name}: Listening for {_notificationList.Count} properties");

                while (_isRunning)
                {
                    // A null result is skipped by both pattern checks, and the loop waits again.
                    var notError = _listener.WaitForNotification(0);

                    // Any camera event ends the loop; only disconnection is enabled for camera
                    // events.
                    if (notError is { IsCameraEvent: true })
                    {
                        Logger.LogDebug($"{_name}: Camera disconnected notification");
                        _isRunning = false;
                        break;
                    }

                    if (notError is { IsPropertyEvent: true } && notError.PropertyId.HasValue)
                    {
                        NotifySubscribers(notError.PropertyId.Value);
                    }
                }
            }
            catch (SdkException ex)
            {
                Logger.LogWarning($"{_name}: SDK exception in thread: {ex.ErrorMessage}");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{_name}: Exception in thread: {ex.Message}");
            }
            finally
            {
                _isRunning = false;
                // Releases Start if an exception happened before the success signal;
                // _startupSucceeded stays false in that case.
                _listenerReady.Set();
                bool lockTaken = false;
                _lock.Enter(ref lockTaken);
                try
                {
                    _listener?.Dispose();
                    _listener = null;
                    _notificationList.Clear();
                }
                finally
                {
                    _lock.Exit(useMemoryBarrier: false);
                }
                Logger.LogDebug($"{_name}: Stopped");
            }
        }

        private void NotifySubscribers(uint propertyId)
        {
            bool lockTaken = false;
            _lock.Enter(ref lockTaken);
            List<Action<uint>>? callbacks = null;
            try
            {
                // The list is copied under the lock so callbacks run without holding the SpinLock
                // and can subscribe or unsubscribe themselves.
                if (_subscriptions.TryGetValue(propertyId, out var list))
                    callbacks = new List<Action<uint>>(list);
            }
            finally
            {
                _lock.Exit(useMemoryBarrier: false);
            }

            if (callbacks == null)
                return;

            foreach (var callback in callbacks)
            {
                // Delivery is asynchronous, so a callback can still run once after its Unsubscribe
                // returns.
                _dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                {
                    callback(propertyId);
                }));
            }
        }

    }
}
