/*
 * Declares a monitor that is started and stopped, raises events when devices are inserted or
 * removed, and lists external drives.
 */
using InSight.CardDetect.Abstract;

// ReSharper disable once CheckNamespace
namespace InSight.CardDetect.Abstract;

internal interface ICardMonitor
{
    event CardMonitor.DeviceInsertedEventHandler DeviceInserted;
    event CardMonitor.DeviceRemovedEventHandler DeviceRemoved;

    void Start();
    void Stop();

    List<DriveInformation> GetExternalDrives();
}
