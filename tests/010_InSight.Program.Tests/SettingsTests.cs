/*
 * Checks that camera settings persist to a settings file and can be exported to JSON, imported
 * into a second install and reset to defaults. Settings builds a storage for a given file and
 * registers every DataEvent property of a fresh CameraEventGroup under its property name in group
 * "Camera". Re-running Settings on the same file shows what was written to disk.
 */
using System.Reflection;
using InSight.EventGroups;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataEventStorage;

namespace InSight.Program.Tests;

public class SettingsTests
{
    /// <summary>The settings file with the camera settings kept in it, as the start registers them (each event under its property name).</summary>
    private static (DataEventStorage, CameraEventGroup) Settings(string file)
    {
        var storage = new DataEventStorage(file);
        var camera = new CameraEventGroup();
        // Reflection picks up every public instance property whose value is a DataEventBase, so
        // new camera settings are included without listing them here.
        foreach (var property in typeof(CameraEventGroup).GetProperties(BindingFlags.Public | BindingFlags.Instance))
            if (property.GetValue(camera) is DataEventBase dataEvent)
                storage.RegisterDataEvent(dataEvent, property.Name, "Camera");
        return (storage, camera);
    }

    [Fact]
    public void CameraSettingsAreKeptExportedAndImportedOnAnotherInstall()
    {
        using var folder = new TempFolder();
        var file = new DataEventStorageFile(Version.Major, Version.Minor, Version.Build);
        var groups = new Dictionary<string, bool> { ["Camera"] = true };
        var export = Path.Combine(folder.Path, "export.json");

        var (storage, camera) = Settings(Path.Combine(folder.Path, "a", "Settings.json"));
        camera.IpCameraList.Data = [Tuple.Create("Left", "127.0.0.1")];
        camera.CaptureIntervalMs.Data = 1500;
        // A fresh storage and group built on the same file must already see 1500, so setting Data
        // is expected to write the file.
        Assert.Equal(1500u, Settings(storage.FilePath).Item2.CaptureIntervalMs.Data);
        // Only the groups marked true in the dictionary take part in the export.
        Assert.True(file.Export(storage.DataEventList, export, DataEventStorageFile.VersionEnforcement.EqualMajorLessOrEqualMinor, groups, IncludeVersionItem: true));

        var (other, imported) = Settings(Path.Combine(folder.Path, "b", "Settings.json"));
        // The import goes into a separate storage under folder b, standing for another
        // installation.
        Assert.True(file.Import(other.DataEventList, export, groups));

        Assert.Equal("127.0.0.1", Assert.Single(imported.IpCameraList.Data).Item2);
        Assert.Equal(1500u, Settings(other.FilePath).Item2.CaptureIntervalMs.Data);
        // Resetting the Camera group empties the IP camera list again.
        Assert.True(file.RestoreToDefault(other.DataEventList, groups));
        Assert.Empty(imported.IpCameraList.Data);
    }
}
