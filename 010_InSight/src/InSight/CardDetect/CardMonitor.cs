/*
 * Watches Windows Management Instrumentation for logical disks appearing and disappearing, and
 * queries WMI to describe FAT32 or exFAT volumes and the physical drives behind them. Start
 * creates two watchers whose callbacks first record the disk name in the shared UI configuration
 * group and then raise DeviceInserted or DeviceRemoved. GetExternalDrives maps each volume to its
 * disk drives through GetDrivesForVolume, which runs every query through GetObjects so that
 * failures become empty or partial lists. The remaining listing methods only write diagnostic
 * output to the debug log.
 */
using System;
using System.Collections.Generic;
using System.Management;
using EngineUtils;
using InSight.CardDetect.Abstract;
using InSight.EventGroups;
using P1Infrastructure.Logging;
using Process = System.Diagnostics.Process;

namespace InSight.CardDetect;

/// <summary>
/// The watchers exist only between Start and Stop, so the two events can fire only in that window.
/// </summary>
class CardMonitor : ICardMonitor
{
    #region Delegates/Events...

    public delegate void DeviceInsertedEventHandler(object sender, DeviceInsertedEventArgs e);

	/// <summary>
	/// Raised after CurrentUsbDriveLetter is updated, carrying the Name of the created logical disk
	/// in RootDirectory.
	/// </summary>
	public event DeviceInsertedEventHandler? DeviceInserted;

	public delegate void DeviceRemovedEventHandler(object sender, DeviceRemovedEventArgs e);

	/// <summary>
	/// Raised after CurrentUsbDriveLetter is cleared, carrying the Name of the deleted logical
	/// disk.
	/// </summary>
	public event DeviceRemovedEventHandler? DeviceRemoved;

    #endregion

    #region Fields...

    /// <summary>
    /// Null until Start runs; Stop relies on null-conditional calls so it can run before Start.
    /// </summary>
    private ManagementEventWatcher? _insertWatcher;
    private ManagementEventWatcher? _removeWatcher;
    /// <summary>
    /// Shared UI state; only its CurrentUsbDriveLetter value is written here, by the two WMI
    /// callbacks.
    /// </summary>
    private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
    #endregion

    public CardMonitor(UiConfigurationEventGroup uiConfigurationEventGroup) 
    {
        _uiConfigurationEventGroup = uiConfigurationEventGroup;
    }

    public void Start()
    {
        // WITHIN 2 makes WMI poll every 2 seconds, so a new disk can be reported up to about two
        // seconds late; any Win32_LogicalDisk matches, not only USB media.
        var insertQuery = new WqlEventQuery("SELECT * FROM __InstanceCreationEvent WITHIN 2 " +
                                            "WHERE TargetInstance ISA 'Win32_LogicalDisk'");
		_insertWatcher = new ManagementEventWatcher(insertQuery);
		_insertWatcher.EventArrived += this.OnDeviceInserted;
		_insertWatcher.Start();

		var removeQuery = new WqlEventQuery("SELECT * FROM __InstanceDeletionEvent WITHIN 2 " +
										    "WHERE TargetInstance ISA 'Win32_LogicalDisk'");
        _removeWatcher = new ManagementEventWatcher(removeQuery);
		_removeWatcher.EventArrived += this.OnDeviceRemoved;
		_removeWatcher.Start();
	}

    public void Stop()
    {
        // Both watchers are stopped before either is disposed.
        _insertWatcher?.Stop();
        _removeWatcher?.Stop();
        _insertWatcher?.Dispose();
        _removeWatcher?.Dispose();
    }

    public void ListObjects()
    {
        RunQuery("Win32_Volume", "SELECT * FROM Win32_Volume");
    }

    /// <summary>
    /// Logs a header and then each result in MOF text; unlike GetObjects, exceptions from the
    /// search are not caught here.
    /// </summary>
    private void RunQuery(string title, string query)
    {
        Logger.LogDebug($"===== {title} ===================================================================================================");
        var searcher = new ManagementObjectSearcher(query);
        foreach (var item in searcher.Get())
        {
            Logger.LogDebug($"{item.GetText(TextFormat.Mof)}");
        }
    }

    /// <summary>
    /// Keeps only results that are ManagementObject instances; on an exception it logs and returns
    /// whatever was collected so far, so callers get an empty or partial list instead of an error.
    /// </summary>
    private List<ManagementObject> GetObjects(string query)
    {
        var returnList = new List<ManagementObject>();
        try
        {
            var searcher = new ManagementObjectSearcher(query);
            foreach (var item in searcher.Get())
            {
                if (item is ManagementObject queryObject)
                {
                    returnList.Add(queryObject);
                }
            }
        }
        catch (Exception ex)
        {
            Logger.LogDebug($"Exception while retrieving ManagementObjects. Exception: {ex.Message}");
        }

        return returnList;
    }

    /// <summary>
    /// Yields one DriveInformation per FAT32 or exFAT volume of DriveType 2 (removable) or 3 (local
    /// disk) that has a drive letter and resolves to exactly one disk drive; volumes with zero or
    /// several drives are skipped.
    /// </summary>
    public List<DriveInformation> GetExternalDrives()
    {
        List<DriveInformation> returnList = [];
        var volumeList = GetObjects("SELECT * FROM Win32_Volume WHERE (DriveType='2' OR DriveType='3') AND (FileSystem='FAT32' OR FileSystem='exFAT')");
        foreach(var volume in volumeList) 
        {
            var drives = GetDrivesForVolume(volume);
            Logger.LogDebug($"DeviceID: {volume["DriveLetter"]}");
                
            foreach (var drive in drives)
            {
                Logger.LogDebug($"  Model: {drive["Model"]}");
                Logger.LogDebug($"  Interface Type: {drive["InterfaceType"]}");
                Logger.LogDebug($"  Media Type: {drive["MediaType"]?.ToString() ?? "Unknown"}");
                // Integer division by 1073741824 (2^30) truncates to whole gibibytes, e.g.
                // 16,000,000,000 bytes logs as 14 GB; a null Size converts to 0.
                Logger.LogDebug($"  Size: {Convert.ToInt64(drive["Size"]) / 1073741824} GB");
                Logger.LogDebug($"  DeviceID: { drive["DeviceID"]}");
            }

            if (drives.Count == 1)
            {
                // Volumes with no mounted letter give null here and are dropped by the
                // empty-string check.
                var driveLetter = volume["DriveLetter"]?.ToString() ?? "";
                if(driveLetter != "")
                {
                    var newDrive = new DriveInformation
                    {
                        DriveLetter = driveLetter,
                        DriveName = volume["Label"]?.ToString() ?? "",
                        Model = drives[0]["Model"]?.ToString() ?? ""
                    };

                    returnList.Add(newDrive);
                }
            }
        }

        return returnList;
    }

    // Windows queries are very slow.  Unfortunately, there doesn't appear 
    // to be a query that will directly get from the Win32_Volume to the USB port in one query
    public void ListUsbDrives0()
    {
        // Loads every matching volume and every SCSI or USB disk drive once, then pairs them in
        // memory by size rather than walking associations per volume.
        var volumeList = GetObjects("SELECT * FROM Win32_Volume WHERE (DriveType='2' OR DriveType='3') AND (FileSystem='FAT32' OR FileSystem='exFAT')");
        var driveList = GetObjects("SELECT * FROM Win32_DiskDrive WHERE InterfaceType='SCSI' OR InterfaceType='USB'");

        List<Tuple<ManagementObject, ManagementObject>> foundVolumeDrivePairs = [];

        // Match by byte size (within 1%) is used since sizes aren't always exactly equal
        foreach (var volume in volumeList)
        {
            var volumeCapacity = Convert.ToInt64(volume["Capacity"]);
            List<ManagementObject> matches = [];

            foreach (var drive in driveList)
            {
                var driveSize = Convert.ToInt64(drive["Size"]);

                // E.g. Capacity 15,900,000,000 against Size 16,000,000,000 gives a ratio of
                // 0.99375 and an error of 0.00625, a match; a Size of 0 makes the ratio infinite
                // or NaN, which never passes the comparison.
                var error = Math.Abs(1.0 - volumeCapacity / (double)driveSize);
                if (error < 0.01)
                {
                    matches.Add(drive);
                }
            }

            // A volume with no match or several matches is not paired; its MOF text and any
            // candidates are dumped instead.
            if (matches.Count == 1)
            {
                foundVolumeDrivePairs.Add(new(volume, matches[0]));
            }
            else
            {
                Logger.LogDebug($"{volume.GetText(TextFormat.Mof)}");
                foreach (var match in matches)
                {
                    Logger.LogDebug($"{match.GetText(TextFormat.Mof)}");
                }
                Logger.LogDebug("");
            }
        }

        foreach(var pair in foundVolumeDrivePairs)
        {
            var volume = pair.Item1;
            var drive = pair.Item2;

            Logger.LogDebug($"DeviceID: {volume["DriveLetter"]}");
            Logger.LogDebug($"Model: {drive["Model"]}");
            Logger.LogDebug($"Interface Type: {drive["InterfaceType"]}");
            Logger.LogDebug($"Media Type: {drive["MediaType"]?.ToString() ?? "Unknown"}");
            Logger.LogDebug($"Size: {Convert.ToInt64(drive["Size"]) / 1073741824} GB");
            Logger.LogDebug($"DeviceID: { drive["DeviceID"]}");

            // The USB decision comes from the association walk in IsUsbDrive, separate from the
            // size pairing above.
            if (IsUsbDrive(volume["DriveLetter"].ToString()))
            {
                Logger.LogDebug("Is USB");
            }
            else
            {
                Logger.LogDebug($"Is Not USB");
            }
        }
    }

    /// <summary>
    /// Follows the volume's drive letter to Win32_LogicalDisk, then through
    /// Win32_LogicalDiskToPartition to partitions, then through Win32_DiskDriveToDiskPartition to
    /// disk drives. Each inner assignment replaces returnList, so the result holds the drives of
    /// the last partition visited; with no drive letter the list stays empty.
    /// </summary>
    private List<ManagementObject> GetDrivesForVolume(ManagementObject volume)
    {
        var returnList = new List<ManagementObject>();

        try
        {
            // Get the drive letter of the volume
            var driveLetter = volume["DriveLetter"]?.ToString() ?? "";
            if (driveLetter != "")
            {
                foreach (ManagementObject partition in GetObjects("SELECT DeviceID FROM Win32_LogicalDisk WHERE DeviceID = '" + driveLetter + "'"))
                {
                    // Get the partitions associated with this logical disk
                    var deviceId = partition["DeviceID"]?.ToString() ?? "";
                    if (deviceId != "")
                    {
                        // Despite its name, the loop variable holds the partitions returned by the
                        // logical-disk-to-partition association, and their DeviceID keys the next
                        // query.
                        foreach (ManagementObject physicalDrive in GetObjects($"ASSOCIATORS OF {{Win32_LogicalDisk.DeviceID='{deviceId}'}} WHERE AssocClass = Win32_LogicalDiskToPartition"))
                        {
                            // Get the disk drives associated with this partition
                            var partitionId = physicalDrive["DeviceID"]?.ToString() ?? "";
                            if (partitionId != "")
                            {
                                returnList = GetObjects($"ASSOCIATORS OF {{Win32_DiskPartition.DeviceID='{partitionId}'}} WHERE AssocClass = Win32_DiskDriveToDiskPartition");
                            }
                        }
                    }
                }
            }
        }
        catch (Exception ex) 
        {
            Logger.LogWarning($"Exception: {ex.Message}");
        }

        return returnList;
    }

    /// <summary>
    /// TargetInstance is the created Win32_LogicalDisk, whose Name is a drive letter such as E:;
    /// storing it in the shared group before raising DeviceInserted lets subscribers read the new
    /// value.
    /// </summary>
    internal void OnDeviceInserted(object sender, EventArrivedEventArgs e)
	{
		var driveName = ((ManagementBaseObject)e.NewEvent["TargetInstance"])["Name"].ToString();
		_uiConfigurationEventGroup.CurrentUsbDriveLetter.Data = driveName;
		HandleDeviceInserted(driveName);
	}

	/// <summary>
	/// Raises DeviceInserted for a given name without touching shared state or needing WMI event
	/// data.
	/// </summary>
	internal void HandleDeviceInserted(string driveName)
	{
		DeviceInserted?.Invoke(this, new DeviceInsertedEventArgs(driveName));
	}

	internal void OnDeviceRemoved(object sender, EventArrivedEventArgs e)
	{
		var driveName = ((ManagementBaseObject)e.NewEvent["TargetInstance"])["Name"].ToString();
		// Clears the shared drive letter whichever disk was removed, even when a different disk is
		// still present.
		_uiConfigurationEventGroup.CurrentUsbDriveLetter.Data = string.Empty;
		HandleDeviceRemoved(driveName);
	}

	internal void HandleDeviceRemoved(string driveName)
	{
		DeviceRemoved?.Invoke(this, new DeviceRemovedEventArgs(driveName));
	}

    /// <summary>
    /// Walks logical disk, partitions and disk drives, returning true at the first drive whose
    /// InterfaceType equals USB ignoring case; false when the letter matches no logical disk or no
    /// drive reports USB. Search exceptions are not caught.
    /// </summary>
    private bool IsUsbDrive(string driveLetter)
    {
        var searcher = new ManagementObjectSearcher("SELECT DeviceID " +
                                                    "FROM Win32_LogicalDisk " +
                                                    "WHERE DeviceID = '" + driveLetter + "'");
        foreach (var partition in searcher.Get())
        {
            string deviceId = partition["DeviceID"].ToString();

            // Get the partitions associated with this logical disk
            var diskDriveSearcher = new ManagementObjectSearcher("ASSOCIATORS OF " +
                                                                 $"{{Win32_LogicalDisk.DeviceID='{deviceId}'}} " +
                                                                 "WHERE AssocClass = Win32_LogicalDiskToPartition");

            foreach (var physicalDrive in diskDriveSearcher.Get())
            {
                var diskDriveShortSearch = new ManagementObjectSearcher("ASSOCIATORS OF " +
                                                                        $"{{Win32_DiskPartition.DeviceID='{physicalDrive["DeviceID"]}'}} " +
                                                                        "WHERE AssocClass = Win32_DiskDriveToDiskPartition");

                // Enumerate the physical drives
                foreach (var drive in diskDriveShortSearch.Get())
                {
                    // Check if the drive's interface type is USB
                    if (drive["InterfaceType"] != null &&
                        drive["InterfaceType"].ToString().Equals("USB", StringComparison.OrdinalIgnoreCase))
                    {
                        return true;
                    }
                }
            }
        }

        return false;
    }
}
