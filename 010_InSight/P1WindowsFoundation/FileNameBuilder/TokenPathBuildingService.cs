// Builds file and folder names from token blocks and free text. No WPF type is used here, so a
// plain net10.0 project can compile and test this file.
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Text;
using System.Text.Json;
using P1WindowsFoundation.FileNameBuilder.Segments;

namespace P1WindowsFoundation.FileNameBuilder;

/// <summary>A name builder: the available blocks, the list in use, previews and (de)serialization.</summary>
public interface IFileNameBuildingService : INotifyPropertyChanged
{
    string Name { get; }

    /// <summary>The blocks of the name in order (free text and tokens).</summary>
    ObservableCollection<ISegment> BuildingList { get; }

    /// <summary>All tokens that can be placed.</summary>
    IReadOnlyCollection<ISegment> GetAllBlocks();

    void AddBlock(ISegment block);

    void AddBlock(ISegment block, int index);

    void RaiseBuildingListChangedEvent();

    /// <summary>The name with sample values, extension included.</summary>
    string ExampleString { get; }

    /// <summary>The name with each token's pattern (e.g. "XXXX-XX-XX"), no extension.</summary>
    string TokenExample { get; }

    string ExampleFileNameExtension { get; set; }

    string SerializeUsedBlocks();

    void DeserializeBlocks(string serialized);
}

public abstract class BaseTokenPathBuildingService<T> : IFileNameBuildingService
{
    /// <summary>The date format of date tokens.</summary>
    protected string dateFormat = "yyyy-MM-dd";

    private readonly List<ISegment> _tokens = new();
    private string _extension = "";

    protected BaseTokenPathBuildingService(string name)
    {
        Name = name;
        BuildingList.CollectionChanged += OnBuildingListChanged;
    }

    public event PropertyChangedEventHandler PropertyChanged;

    public string Name { get; }

    public ObservableCollection<ISegment> BuildingList { get; } = new();

    public string ExampleFileNameExtension
    {
        get => _extension;
        set
        {
            _extension = value ?? "";
            RaiseBuildingListChangedEvent();
        }
    }

    public string ExampleString => string.Concat(BuildingList.Select(s => s.ExampleValue)) + ExampleFileNameExtension;

    public string TokenExample => string.Concat(BuildingList.Select(s => s is FreeTextSegment<T> ? s.ExampleValue : s.Pattern));

    /// <summary>Sets the tokens that can be placed; none is in use until added.</summary>
    protected void SetTokens(List<ISegment> tokens)
    {
        _tokens.Clear();
        _tokens.AddRange(tokens);
    }

    public IReadOnlyCollection<ISegment> GetAllBlocks() => _tokens.AsReadOnly();

    public void AddBlock(ISegment block) => AddBlock(block, BuildingList.Count);

    public void AddBlock(ISegment block, int index)
    {
        if (block == null)
            return;
        index = Math.Clamp(index, 0, BuildingList.Count);
        BuildingList.Insert(index, block);
        if (_tokens.Contains(block))
            block.IsInUse = true;
    }

    public void RaiseBuildingListChangedEvent()
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(BuildingList)));
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ExampleString)));
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TokenExample)));
    }

    /// <summary>The name for one set of parameters.</summary>
    public string GetResolvedString(T parameters)
    {
        var builder = new StringBuilder();
        foreach (var segment in BuildingList.ToList())
            builder.Append(segment.Resolve(parameters));
        return builder.ToString();
    }

    /// <summary>
    /// The blocks in use as a JSON array of strings: a token by its name ("[Date]"), a token with
    /// editable text as name=text ("[Counter]=0001"), free text as itself. Empty text is left out.
    /// </summary>
    public string SerializeUsedBlocks()
    {
        var items = new List<string>();
        foreach (var segment in BuildingList)
        {
            if (_tokens.Contains(segment))
                items.Add(segment is IMutableSegment mutable ? segment.DisplayName + "=" + mutable.MutableContent : segment.DisplayName);
            else if (segment is IMutableSegment text && !string.IsNullOrEmpty(text.MutableContent))
                items.Add(text.MutableContent);
        }
        return JsonSerializer.Serialize(items);
    }

    /// <summary>Replaces the building list with what SerializeUsedBlocks wrote; unreadable text leaves the list empty.</summary>
    public void DeserializeBlocks(string serialized)
    {
        foreach (var token in _tokens)
            token.IsInUse = false;
        BuildingList.Clear();
        if (string.IsNullOrWhiteSpace(serialized))
            return;
        List<string> items;
        try
        {
            items = JsonSerializer.Deserialize<List<string>>(serialized);
        }
        catch (JsonException)
        {
            return;
        }
        foreach (var item in items ?? new List<string>())
        {
            var token = _tokens.FirstOrDefault(t => !t.IsInUse && t.DisplayName == item)
                ?? _tokens.FirstOrDefault(t => !t.IsInUse && t is IMutableSegment && item.StartsWith(t.DisplayName + "=", StringComparison.Ordinal));
            if (token != null)
            {
                if (token is IMutableSegment mutable && item.Length > token.DisplayName.Length)
                    mutable.MutableContent = item.Substring(token.DisplayName.Length + 1);
                AddBlock(token);
            }
            else
            {
                AddBlock(new FreeTextSegment<T> { MutableContent = item });
            }
        }
    }

    private readonly HashSet<ISegment> _observed = new();

    private void OnBuildingListChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
        foreach (var segment in _observed)
            segment.PropertyChanged -= OnSegmentChanged;
        _observed.Clear();
        foreach (var segment in BuildingList)
        {
            if (_observed.Add(segment))
                segment.PropertyChanged += OnSegmentChanged;
        }
        RaiseBuildingListChangedEvent();
    }

    private void OnSegmentChanged(object sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName != nameof(ISegment.ToolTip))
            RaiseBuildingListChangedEvent();
    }
}
