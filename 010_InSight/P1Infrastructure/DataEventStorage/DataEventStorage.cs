using System.Text.Json;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Logging;

namespace P1Infrastructure.DataEventStorage;

/// <summary>One stored data event: the event, the name it is stored under and its settings group.</summary>
public class DataEventStorageItem
{
    public DataEventBase DataEvent { get; init; }
    public string Name { get; init; }
    public string Group { get; init; }
}

/// <summary>A settings group of a storage, with the defaults the restore/import/export dialogs tick.</summary>
public class DataEventStorageGroup
{
    public string Description { get; set; } = string.Empty;
    public bool IncludeInRestoreDefault { get; set; } = true;
    public bool IncludeInImportDefault { get; set; } = true;
    public bool IncludeInExportDefault { get; set; } = true;
}

/// <summary>
/// Keeps data events in a settings file: a registered event takes the value stored under its name,
/// and each later change of it is written back to the file.
/// </summary>
public class DataEventStorage : IDataEventHandler
{
    private readonly object _lock = new();
    private readonly string _filePath;
    private readonly Dictionary<string, string> _stored;
    private readonly List<DataEventStorageItem> _items = [];

    public DataEventStorage(string filePath)
    {
        _filePath = filePath;
        _stored = Load(filePath);
    }

    public string FilePath => _filePath;

    /// <summary>The registered events.</summary>
    public List<DataEventStorageItem> DataEventList
    {
        get
        {
            lock (_lock)
                return [.. _items];
        }
    }

    /// <summary>The settings groups by name.</summary>
    public Dictionary<string, DataEventStorageGroup> GroupList { get; } = [];

    /// <summary>Stores <paramref name="dataEvent"/> under <paramref name="name"/> in <paramref name="group"/>, and gives it its stored value.</summary>
    public void RegisterDataEvent(DataEventBase dataEvent, string name, string group)
    {
        string stored;
        lock (_lock)
        {
            _items.Add(new DataEventStorageItem { DataEvent = dataEvent, Name = name, Group = group });
            if (group != null && !GroupList.ContainsKey(group))
                GroupList[group] = new DataEventStorageGroup();
            _stored.TryGetValue(name, out stored);
        }

        if (stored != null && !dataEvent.Deserialize(stored))
            Logger.LogWarning("Stored setting {0} could not be read: {1}", name, stored);

        dataEvent.Subscribe(this, _items.Count - 1);
    }

    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
        lock (_lock)
        {
            foreach (var item in _items.Where(i => ReferenceEquals(i.DataEvent, dataEvent)))
                _stored[item.Name] = dataEvent.Serialize();
            Save();
        }
    }

    private void Save()
    {
        if (string.IsNullOrEmpty(_filePath))
            return;
        try
        {
            string folder = Path.GetDirectoryName(Path.GetFullPath(_filePath));
            Directory.CreateDirectory(folder);
            File.WriteAllText(_filePath, JsonSerializer.Serialize(_stored, new JsonSerializerOptions { WriteIndented = true }));
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            Logger.LogError(ex, "Settings could not be written to {0}", _filePath);
        }
    }

    private static Dictionary<string, string> Load(string filePath)
    {
        if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath))
            return [];
        try
        {
            return JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(filePath)) ?? [];
        }
        catch (Exception ex) when (ex is IOException or JsonException or UnauthorizedAccessException)
        {
            Logger.LogError(ex, "Settings could not be read from {0}", filePath);
            return [];
        }
    }
}
