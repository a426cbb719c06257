/*
 * Covers the shared infrastructure: logging to file, zipping diagnostics, value events with
 * persistence and export, localized string lookup, and GPS time conversion. TempFolder gives each
 * test a private directory that is removed on dispose. Recorder stands in for a subscriber by
 * noting each event it receives. RegisterDataEvent links a DataEvent value to a DataEventStorage
 * file. Persistence is checked by opening a second storage on the same file and reading the saved
 * values back.
 */
using System.IO.Compression;
using System.Resources;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataEventStorage;
using P1Infrastructure.Diagnostics;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;

namespace InSight.Camera.Tests;

public sealed class TempFolder : IDisposable
{
    /// <summary>
    /// The folder is created on construction, with an "insight-tests" prefix in the temp directory.
    /// </summary>
    public string Path { get; } = Directory.CreateTempSubdirectory("insight-tests").FullName;
    /// <summary>
    /// Only joins the path; nothing is created.
    /// </summary>
    public string File(string name) => System.IO.Path.Combine(Path, name);
    /// <summary>
    /// The delete is recursive, so any files and subfolders a test wrote are removed too.
    /// </summary>
    public void Dispose() => Directory.Delete(Path, true);
}

class Recorder : IDataEventHandler
{
    public List<(int ClientId, string Name)> Received { get; } = [];
    /// <summary>
    /// Keeps the client id given at subscription together with the event's name.
    /// </summary>
    public void HandleDataEvent(int clientId, DataEventBase dataEvent) => Received.Add((clientId, dataEvent.Name));
}

public class LoggerTests
{
    [Fact]
    public void LoggedMessagesReachTheLogFile()
    {
        using var folder = new TempFolder();
        Logger.Initialize(folder.Path, "Test");

        Logger.LogWarning("Camera {0} not ready", "SIM0001");
        // A message with braces and no arguments must be written as it is, not treated as a format
        // string.
        Logger.LogDebug("Text with {braces} and no arguments");

        string log = File.ReadAllText(Logger.CurrentLogFile);
        Assert.Contains("[WARN]", log);
        Assert.Contains("Camera SIM0001 not ready", log);
        Assert.Contains("Text with {braces} and no arguments", log);
    }

    [Fact]
    public void DiagnosticsExportPacksLogsConfigAndExtraFolders()
    {
        using var folder = new TempFolder();
        Directory.CreateDirectory(folder.File("logs"));
        Directory.CreateDirectory(folder.File("config"));
        Directory.CreateDirectory(folder.File("recipes"));
        File.WriteAllText(folder.File("logs/a.log"), "log");
        File.WriteAllText(folder.File("config/settings.json"), "{}");
        File.WriteAllText(folder.File("recipes/r.json"), "{}");

        // The log and config folders go under "Logs" and "Config" in the zip. Each extra folder
        // goes under its dictionary key, here "Recipe".
        string zip = DiagnosticLogsExport.ExportLogs(folder.File("logs"), folder.File("config"), folder.Path,
            new Dictionary<string, string> { ["Recipe"] = folder.File("recipes") });

        using var archive = ZipFile.OpenRead(zip);
        // Entries are sorted so the check does not depend on archive order.
        Assert.Equal(["Config/settings.json", "Logs/a.log", "Recipe/r.json"], archive.Entries.Select(e => e.FullName).Order());
    }
}

public class DataEventTests
{
    [Fact]
    public void ASetValueReachesItsSubscriberAndItsStore()
    {
        using var folder = new TempFolder();
        var storage = new DataEventStorage(folder.File("settings.json"));
        // Default 80, limited to the range 0 to 100.
        var jpegQuality = new DataEvent<int>("JpegQuality", 80, 0, 100);
        storage.RegisterDataEvent(jpegQuality, jpegQuality.Name, "Processing");
        var subscriber = new Recorder();
        // The subscriber receives this client id, 7, back with each event.
        jpegQuality.Subscribe(subscriber, 7);

        jpegQuality.Data = 95;

        Assert.Equal([(7, "JpegQuality")], subscriber.Received);
        // A fresh event with default 80 takes the saved 95 from the file when it is registered.
        var restored = new DataEvent<int>("JpegQuality", 80, 0, 100);
        new DataEventStorage(folder.File("settings.json")).RegisterDataEvent(restored, restored.Name, "Processing");
        Assert.Equal(95, restored.Data);
    }

    [Fact]
    public void AnUnchangedValueIsNotSignalledAndValuesStayInRange()
    {
        var gain = new DataEvent<float>("Gain", 1f, 0f, 10f);
        var subscriber = new Recorder();
        gain.Subscribe(subscriber);

        // Setting the current value 1 sends nothing. Setting 25, which is above the maximum 10,
        // stores 10 and sends the one notification.
        gain.Data = 1f;
        gain.Data = 25f;

        Assert.Single(subscriber.Received);
        Assert.Equal(10f, gain.Data);
    }

    [Fact]
    public void TupleAndListValuesSurviveTheStore()
    {
        using var folder = new TempFolder();
        // A three-float tuple and a string list, to check that both forms are written and read
        // back.
        var gains = new DataEvent<(float, float, float)>("WhiteBalanceGainValue", (1f, 1f, 1f));
        var cameras = new DataEvent<List<string>>("ExpectedCameraList", []);
        var storage = new DataEventStorage(folder.File("settings.json"));
        storage.RegisterDataEvent(gains, gains.Name, "Adjustments");
        storage.RegisterDataEvent(cameras, cameras.Name, "Camera");
        gains.Data = (3.3f, 1f, 1.5f);
        cameras.Data = ["USB:SIM0001"];

        var restoredGains = new DataEvent<(float, float, float)>("WhiteBalanceGainValue", (1f, 1f, 1f));
        var restoredCameras = new DataEvent<List<string>>("ExpectedCameraList", []);
        var restoredStorage = new DataEventStorage(folder.File("settings.json"));
        restoredStorage.RegisterDataEvent(restoredGains, restoredGains.Name, "Adjustments");
        restoredStorage.RegisterDataEvent(restoredCameras, restoredCameras.Name, "Camera");

        Assert.Equal((3.3f, 1f, 1.5f), restoredGains.Data);
        Assert.Equal(["USB:SIM0001"], restoredCameras.Data);
    }

    [Fact]
    public void ExportAndImportTakeOnlyTheTickedGroups()
    {
        using var folder = new TempFolder();
        var storage = new DataEventStorage(folder.File("settings.json"));
        var quality = new DataEvent<int>("JpegQuality", 80);
        var folderName = new DataEvent<string>("CaptureFolder", "");
        storage.RegisterDataEvent(quality, quality.Name, "Processing");
        storage.RegisterDataEvent(folderName, folderName.Name, "Camera");
        quality.Data = 60;
        folderName.Data = "flight1";
        // The three numbers are the file version; the next test shows that the second one is the
        // minor version compared on import.
        var file = new DataEventStorageFile(3, 2, 1);
        Assert.True(file.Export(storage.DataEventList, folder.File("export.set"), DataEventStorageFile.VersionEnforcement.EqualMajorLessOrEqualMinor,
            new() { ["Processing"] = true, ["Camera"] = true }, IncludeVersionItem: true));
        // Values are reset so the effect of the import can be seen.
        quality.Data = 80;
        folderName.Data = "";

        // Camera is unticked, so CaptureFolder keeps "" while JpegQuality gets 60 back.
        Assert.True(file.Import(storage.DataEventList, folder.File("export.set"), new() { ["Processing"] = true, ["Camera"] = false }));

        Assert.Equal(60, quality.Data);
        Assert.Equal("", folderName.Data);
    }

    [Fact]
    public void ImportRefusesAFileOfANewerMinorVersion()
    {
        using var folder = new TempFolder();
        var quality = new DataEvent<int>("JpegQuality", 80);
        var list = new List<DataEventStorageItem> { new() { DataEvent = quality, Name = quality.Name, Group = "Processing" } };
        var groups = new Dictionary<string, bool> { ["Processing"] = true };
        quality.Data = 60;
        new DataEventStorageFile(3, 3, 0).Export(list, folder.File("new.set"), DataEventStorageFile.VersionEnforcement.EqualMajorLessOrEqualMinor, groups, IncludeVersionItem: true);
        quality.Data = 80;

        // The file was written as 3.3.0 and the reader is 3.2.0: same major, newer minor. Import
        // therefore returns false and the value stays 80.
        Assert.False(new DataEventStorageFile(3, 2, 0).Import(list, folder.File("new.set"), groups));
        Assert.Equal(80, quality.Data);
    }
}

public class StringsTests
{
    [Fact]
    public void StringsAreLookedUpByGroupAndTextAndMissingOnesAreRecorded()
    {
        // Strings are read from the test assembly's embedded Strings resources.
        Strings.ResourceManager = new ResourceManager("InSight.Camera.Tests.Resources.Strings", typeof(StringsTests).Assembly);

        // A key that is found gives its translation. A missing one returns the given text and is
        // recorded as "group: text".
        Assert.Equal("Add pictures", Strings.Lookup("Generic", "Add Images"));
        Assert.Equal("Remove Images", Strings.Lookup("Generic", "Remove Images"));
        Assert.Contains("Generic: Remove Images", Strings.MissingKeys);
        Assert.DoesNotContain("Generic: Add Images", Strings.MissingKeys);
    }
}

public class GpsTimeTests
{
    [Fact]
    public void UtcTimesConvertToGpsWeekAndSecondsWithTheLeapSeconds()
    {
        // 2024-01-01 00:00 UTC is a Monday, and GPS week 2295 began on the Sunday before. So 86400
        // s into the week plus 18 leap seconds gives 86418.
        DateTimeExtensions.GpsWeeksAndSeconds(new DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc), out uint week, out double seconds);

        Assert.Equal(2295u, week);
        Assert.Equal(86418, seconds, 6);
        // Converting the week and seconds back yields 00:00:18, with the leap seconds still
        // included.
        Assert.Equal(new DateTime(2024, 1, 1, 0, 0, 18, DateTimeKind.Utc), week.FromUtcWeeksAndSeconds(seconds));
    }
}
