// Stand-in for the camera maker's native camera SDK (P1.CameraSdk): notifications and the listener that waits for them.
using System.Collections.Concurrent;

namespace P1.CameraSdk;

internal sealed class NotificationEvent : INotificationEvent
{
    public EventType Type { get; init; }
    public bool IsSdkEvent => Type is EventType.CameraFound or EventType.CameraRemoved or EventType.CameraOpened or EventType.CameraClosed;
    public bool IsPropertyEvent => Type == EventType.PropertyChanged;
    public bool IsCameraEvent => !IsSdkEvent && !IsPropertyEvent;
    public CameraDescriptor Camera { get; init; }
    public uint? PropertyId { get; init; }
    public IFullImage FullImage { get; init; }
    public int TransferProgressPercent { get; init; }
    internal SimulatedDevice Device { get; init; }
    public void Dispose() { }
}

internal sealed class FullImage(string fileName, byte[] data) : IFullImage
{
    public string FileName { get; } = fileName;
    public ReadOnlyMemory<byte> Data { get; } = data;
    public void Dispose() { }
}

/// <summary>
/// Receives the notifications it was enabled for: of the SDK (cameras found, removed, opened,
/// closed), of a camera (images, transfers, disconnection) or of a camera's properties.
/// <see cref="WaitForNotification"/> blocks until one arrives or <see cref="WakeUpWaitingThread"/>.
/// </summary>
public class Listener : IDisposable
{
    private static readonly List<Listener> _listeners = [];
    private readonly BlockingCollection<INotificationEvent> _queue = new();
    private readonly HashSet<EventType> _sdkEvents = [];
    private readonly HashSet<(SimulatedDevice, EventType)> _cameraEvents = [];
    private readonly HashSet<(SimulatedDevice, uint)> _propertyEvents = [];
    private bool _disposed;

    public Listener()
    {
        lock (_listeners)
            _listeners.Add(this);
    }

    public Listener(Camera camera, EventType eventType) : this() => EnableNotification(camera, eventType);

    public Listener(Camera camera, uint propertyId) : this() => EnableNotification(camera, propertyId);

    public void EnableNotification(EventType sdkEventType)
    {
        lock (_listeners) _sdkEvents.Add(sdkEventType);
    }

    public void DisableNotification(EventType sdkEventType)
    {
        lock (_listeners) _sdkEvents.Remove(sdkEventType);
    }

    public void EnableNotification(Camera camera, EventType eventType)
    {
        lock (_listeners) _cameraEvents.Add((camera.Device, eventType));
    }

    public void DisableNotification(Camera camera, EventType eventType)
    {
        lock (_listeners) _cameraEvents.Remove((camera.Device, eventType));
    }

    public void EnableNotification(Camera camera, uint propertyId, bool immediate = false)
    {
        lock (_listeners) _propertyEvents.Add((camera.Device, propertyId));
    }

    public void DisableNotification(Camera camera, uint propertyId, bool immediate = false)
    {
        lock (_listeners) _propertyEvents.Remove((camera.Device, propertyId));
    }

    /// <summary>The next notification; waits at most <paramref name="timeoutMs"/> ms (0: until one comes or the wait is woken). Null when none came.</summary>
    public INotificationEvent WaitForNotification(int timeoutMs = 0)
    {
        if (_disposed)
            throw new SdkException(ErrorCode.OperationCanceled, "Listener is disposed");
        _queue.TryTake(out var notification, timeoutMs <= 0 ? Timeout.Infinite : timeoutMs);
        return notification is WakeUp ? null : notification;
    }

    /// <summary>Makes a waiting <see cref="WaitForNotification"/> return null.</summary>
    public void WakeUpWaitingThread()
    {
        if (!_disposed)
            _queue.Add(new WakeUp());
    }

    public void Dispose()
    {
        lock (_listeners)
            _listeners.Remove(this);
        _disposed = true;
        GC.SuppressFinalize(this);
    }

    internal static void Post(NotificationEvent notification)
    {
        lock (_listeners)
        {
            foreach (var listener in _listeners)
            {
                bool wanted = notification.IsSdkEvent ? listener._sdkEvents.Contains(notification.Type)
                    : notification.IsPropertyEvent ? listener._propertyEvents.Contains((notification.Device, notification.PropertyId.GetValueOrDefault()))
                    : listener._cameraEvents.Contains((notification.Device, notification.Type));
                if (wanted && !listener._queue.IsAddingCompleted)
                    listener._queue.Add(notification);
            }
        }
    }

    private sealed class WakeUp : INotificationEvent
    {
        public EventType Type => default;
        public bool IsSdkEvent => false;
        public bool IsCameraEvent => false;
        public bool IsPropertyEvent => false;
        public CameraDescriptor Camera => null;
        public uint? PropertyId => null;
        public IFullImage FullImage => null;
        public int TransferProgressPercent => 0;
        public void Dispose() { }
    }
}
