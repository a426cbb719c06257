using System.Text.Json;

namespace P1Infrastructure.DataEvents;

/// <summary>
/// A named value: setting <see cref="Data"/> to a new value signals every subscriber. With a
/// minimum and maximum, values are kept within them.
/// </summary>
public class DataEvent<T> : DataEventBase
{
    private readonly object _dataLock = new();
    private T _data;
    private readonly Func<T, T, bool> _isEqual = EqualityComparer<T>.Default.Equals;
    private readonly Func<T, T> _copy = value => value;

    public DataEvent(string name) : this(name, default(T)) { }

    public DataEvent(string name, T defaultValue) : base(name)
    {
        DefaultValue = defaultValue;
        _data = defaultValue;
    }

    public DataEvent(string name, T defaultValue, T minValue, T maxValue) : this(name, defaultValue)
    {
        MinValue = minValue;
        MaxValue = maxValue;
        HasRange = true;
    }

    /// <summary>A value compared by <paramref name="isEqual"/> (a set it calls equal signals no one), kept as <paramref name="copy"/> makes it.</summary>
    public DataEvent(string name, T defaultValue, Func<T, T, bool> isEqual, Func<T, T> copy) : base(name)
    {
        _isEqual = isEqual;
        _copy = copy;
        DefaultValue = defaultValue;
        _data = copy(defaultValue);
    }

    public T DefaultValue { get; set; }
    public T MinValue { get; }
    public T MaxValue { get; }
    public bool HasRange { get; }

    /// <summary>The value; a set that changes it signals the subscribers.</summary>
    public T Data
    {
        get
        {
            lock (_dataLock)
                return _data;
        }
        set
        {
            T limited = _copy(Limit(value));
            lock (_dataLock)
            {
                if (_isEqual(_data, limited))
                    return;
                _data = limited;
            }
            Signal();
        }
    }

    public override object DataAsObject
    {
        get => Data;
        set => Data = (T)value;
    }

    public override void SetToDefault() => Data = DefaultValue;

    public override string Serialize() => JsonSerializer.Serialize(Data, JsonOptions);

    public override bool Deserialize(string text)
    {
        try
        {
            Data = JsonSerializer.Deserialize<T>(text, JsonOptions);
            return true;
        }
        catch (JsonException) { return false; }
        catch (NotSupportedException) { return false; }
    }

    private T Limit(T value)
    {
        if (!HasRange || value is not IComparable<T> comparable)
            return value;
        if (comparable.CompareTo(MinValue) < 0)
            return MinValue;
        if (comparable.CompareTo(MaxValue) > 0)
            return MaxValue;
        return value;
    }

    public override string ToString() => $"{Name}={Data}";
}
