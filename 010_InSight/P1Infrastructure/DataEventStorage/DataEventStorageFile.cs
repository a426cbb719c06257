using System.Text.Json;
using P1Infrastructure.Logging;

namespace P1Infrastructure.DataEventStorage;

/// <summary>
/// Exports the stored settings of chosen groups to a settings file, imports them back, and restores
/// chosen groups to their defaults. A file carries the program version that wrote it; an import
/// checks it against the running version by the rule the file names.
/// </summary>
public class DataEventStorageFile
{
    public enum VersionEnforcement
    {
        None,
        EqualMajor,
        EqualMajorLessOrEqualMinor,
        EqualVersion
    }

    private readonly int _major;
    private readonly int _minor;
    private readonly int _build;

    public DataEventStorageFile(int major, int minor, int build)
    {
        _major = major;
        _minor = minor;
        _build = build;
    }

    private class FileContents
    {
        public int[] Version { get; set; }
        public VersionEnforcement Enforcement { get; set; }
        public List<FileItem> Items { get; set; } = [];
    }

    private class FileItem
    {
        public string Group { get; set; }
        public string Name { get; set; }
        public string Value { get; set; }
    }

    /// <summary>Writes the events of the ticked groups to <paramref name="filePath"/>.</summary>
    public bool Export(List<DataEventStorageItem> dataEventList, string filePath, VersionEnforcement versionEnforcement,
        Dictionary<string, bool> groupList, bool IncludeVersionItem = false)
    {
        var contents = new FileContents
        {
            Version = IncludeVersionItem ? [_major, _minor, _build] : null,
            Enforcement = IncludeVersionItem ? versionEnforcement : VersionEnforcement.None,
            Items = dataEventList.Where(i => IsTicked(groupList, i.Group))
                .Select(i => new FileItem { Group = i.Group, Name = i.Name, Value = i.DataEvent.Serialize() }).ToList()
        };
        try
        {
            File.WriteAllText(filePath, JsonSerializer.Serialize(contents, new JsonSerializerOptions { WriteIndented = true }));
            return true;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            Logger.LogError(ex, "Settings export to {0} failed", filePath);
            return false;
        }
    }

    /// <summary>
    /// Sets the events of the ticked groups from <paramref name="filePath"/>. With
    /// <paramref name="extendScope"/> the items of every group in the file are taken.
    /// </summary>
    public bool Import(List<DataEventStorageItem> dataEventList, string filePath, Dictionary<string, bool> groupList, bool extendScope = false)
    {
        FileContents contents;
        try
        {
            contents = JsonSerializer.Deserialize<FileContents>(File.ReadAllText(filePath));
        }
        catch (Exception ex) when (ex is IOException or JsonException or UnauthorizedAccessException)
        {
            Logger.LogError(ex, "Settings import from {0} failed", filePath);
            return false;
        }
        if (contents == null || !VersionAccepted(contents))
        {
            Logger.LogWarning("Settings file {0} does not fit version {1}.{2}.{3}", filePath, _major, _minor, _build);
            return false;
        }

        bool allRead = true;
        foreach (var fileItem in contents.Items)
        {
            if (!extendScope && !IsTicked(groupList, fileItem.Group))
                continue;
            foreach (var item in dataEventList.Where(i => i.Name == fileItem.Name && i.Group == fileItem.Group))
                allRead &= item.DataEvent.Deserialize(fileItem.Value);
        }
        return allRead;
    }

    /// <summary>Sets the events of the ticked groups to their defaults.</summary>
    public bool RestoreToDefault(List<DataEventStorageItem> dataEventList, Dictionary<string, bool> groupList)
    {
        foreach (var item in dataEventList.Where(i => IsTicked(groupList, i.Group)))
            item.DataEvent.SetToDefault();
        return true;
    }

    private bool VersionAccepted(FileContents contents)
    {
        if (contents.Version == null || contents.Version.Length < 3)
            return contents.Enforcement == VersionEnforcement.None;
        int major = contents.Version[0], minor = contents.Version[1], build = contents.Version[2];
        return contents.Enforcement switch
        {
            VersionEnforcement.EqualMajor => major == _major,
            VersionEnforcement.EqualMajorLessOrEqualMinor => major == _major && minor <= _minor,
            VersionEnforcement.EqualVersion => major == _major && minor == _minor && build == _build,
            _ => true
        };
    }

    private static bool IsTicked(Dictionary<string, bool> groupList, string group) =>
        group != null && groupList != null && groupList.TryGetValue(group, out bool ticked) && ticked;
}
