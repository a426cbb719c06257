using System.Globalization;
using P1Infrastructure.DataEvents;

namespace P1Infrastructure.DataObjects;

/// <summary>A setting shown by a settings view: a display name over a data event.</summary>
public interface IDataObject
{
    string Name { get; }
    DataEventBase DataEventBase { get; }
}

/// <summary>A setting without a value, e.g. a button that signals its event.</summary>
public interface IEmptyDataObject : IDataObject { }

public interface IBoolDataObject : IDataObject
{
    bool Value { get; set; }
}

public interface IStringDataObject : IDataObject
{
    string ValueAsString { get; set; }
}

public interface INumericDataObject<T> : IStringDataObject
{
    T Value { get; set; }
    T MinValue { get; }
    T MaxValue { get; }
    T StepValue { get; set; }
    string Unit { get; set; }
}

/// <summary>An on/off setting over a bool data event.</summary>
public class BoolDataObject(string name, DataEvent<bool> dataEvent) : IBoolDataObject
{
    public string Name { get; } = name;
    public DataEventBase DataEventBase => dataEvent;
    public bool Value { get => dataEvent.Data; set => dataEvent.Data = value; }
}

/// <summary>A number setting over a numeric data event, within the event's range, changed in steps of <see cref="StepValue"/>.</summary>
public class NumericDataObject<T>(string name, DataEvent<T> dataEvent) : INumericDataObject<T>
    where T : struct, IConvertible
{
    public string Name { get; } = name;
    public DataEventBase DataEventBase => dataEvent;
    public T Value { get => dataEvent.Data; set => dataEvent.Data = value; }
    public T MinValue => dataEvent.MinValue;
    public T MaxValue => dataEvent.MaxValue;
    public T StepValue { get; set; } = (T)Convert.ChangeType(1, typeof(T), CultureInfo.InvariantCulture);
    public string Unit { get; set; } = string.Empty;

    public string ValueAsString
    {
        get => Convert.ToString(Value, CultureInfo.CurrentCulture);
        set
        {
            if (double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, out double number))
                Value = (T)Convert.ChangeType(number, typeof(T), CultureInfo.InvariantCulture);
        }
    }
}

/// <summary>A choice among the values of an enum, shown by their display texts (the enum names where none are given).</summary>
public class EnumListDataObject<T> : IStringDataObject where T : struct, Enum
{
    private readonly DataEvent<T> _dataEvent;
    private readonly Dictionary<T, string> _texts;

    public EnumListDataObject(string name, DataEvent<T> dataEvent, Dictionary<T, string> texts = null)
    {
        Name = name;
        _dataEvent = dataEvent;
        _texts = texts ?? Enum.GetValues<T>().Distinct().ToDictionary(v => v, v => v.ToString());
    }

    public string Name { get; }
    public DataEventBase DataEventBase => _dataEvent;
    public T Value { get => _dataEvent.Data; set => _dataEvent.Data = value; }

    public List<string> ValueAsStringList => _texts.Values.ToList();

    public string ValueAsString
    {
        get => _texts.TryGetValue(_dataEvent.Data, out var text) ? text : _dataEvent.Data.ToString();
        set
        {
            foreach (var pair in _texts.Where(p => p.Value == value))
            {
                _dataEvent.Data = pair.Key;
                return;
            }
        }
    }
}
