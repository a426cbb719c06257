/*
 * Event data holding the drive name reported when a logical disk appears.
 */
using System;

namespace InSight.CardDetect;

class DeviceInsertedEventArgs : EventArgs
{
    public string RootDirectory { get; }

    public DeviceInsertedEventArgs(string rootDirectory)
    {
        RootDirectory = rootDirectory;
    }
}
