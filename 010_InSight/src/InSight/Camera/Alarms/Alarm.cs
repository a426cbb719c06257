/*
 * Defines the kinds of camera alarm and an Alarm record that holds the camera, the alarm kind, a
 * message and the time it was first seen. A warning is logged when an alarm is created and again
 * each time it recurs. Each alarm takes an increasing Key from a static counter, which AlarmList
 * uses as its dictionary key.
 */
using InSight.Definitions;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;

namespace InSight.Camera.Alarms;

public enum AlarmId
{
    Usb2Connection,
    CameraNotReady,
    CameraMessage,
    ImageNotSaved,
    ImageNotReceived,
    ImageNoGPS,
    ImageLogEntryFailed
};

public class Alarm
{
    /// <summary>
    /// Default texts exist for only three ids. Other ids get a null Message unless the caller
    /// passes one in.
    /// </summary>
    private static readonly Dictionary<AlarmId, string> AlarmList = new()
    {
        {
            AlarmId.CameraNotReady,
            Strings.Lookup(LocalizationGroup.Camera, "Camera not ready when triggering")
        },
        {
            AlarmId.Usb2Connection,
            Strings.Lookup(LocalizationGroup.Camera, "Camera connected via USB2 - which is slow")
        },
        {
            AlarmId.ImageNotReceived,
            Strings.Lookup(LocalizationGroup.Camera, "No image received from camera after triggering")
        }
    };

    private static int _count;


    public Alarm(CameraProxy camera, AlarmId id, string? message = null)
    {
        CameraProxy = camera;
        Id = id;
        FirstTime = DateTime.Now;
        // The key is read before the counter is incremented, so the first alarm gets key 0.
        Key = _count++;

        if (string.IsNullOrEmpty(message))
        {
            if (AlarmList.TryGetValue(id, out var id2)) Message = id2;
        }
        else
        {
            Message = message;
        }

        Logger.LogWarning($"Alarm triggered: {camera.NiceName} {camera.SerialNo}: {Message}");
    }

    /// <summary>
    /// Count starts at 1 for the occurrence that created the alarm. Increment adds each later
    /// repeat.
    /// </summary>
    public int Count { get; private set; } = 1;

    public void Increment()
    {
        Count++;
        Logger.LogWarning($"Alarm triggered: {CameraProxy.NiceName} {CameraProxy.SerialNo}: {Message}");
    }

    public int Key { get; }
    public AlarmId Id { get; }
    public string? Message { get; }
    public DateTime FirstTime { get; }
    public CameraProxy CameraProxy { get; }
}
