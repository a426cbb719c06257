/*
 * Event data holding the drive name of a removed logical disk.
 */
namespace InSight.CardDetect;

class DeviceRemovedEventArgs
{
    public string RootDirectory { get; }

    public DeviceRemovedEventArgs(string rootDirectory)
    {
        RootDirectory = rootDirectory;
    }
}
