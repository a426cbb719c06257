using System.Text.Json;

namespace P1Infrastructure.DataEvents;

/// <summary>
/// A named event that subscribers are told of when it is signalled: a value that changes
/// (<see cref="DataEvent{T}"/>) or a bare trigger (<see cref="TriggerEvent"/>). A subscriber gets
/// <see cref="IDataEventHandler.HandleDataEvent"/> with the client id it subscribed with.
/// </summary>
public abstract class DataEventBase
{
    private readonly object _subscriberLock = new();
    private List<(IDataEventHandler Handler, int ClientId)> _subscribers = [];

    internal static readonly JsonSerializerOptions JsonOptions = new() { IncludeFields = true };

    protected DataEventBase(string name)
    {
        Name = name;
    }

    public string Name { get; }

    /// <summary>Raised after each signal, for code that is no <see cref="IDataEventHandler"/>.</summary>
    public event Action<DataEventBase> Signalled;

    public void Subscribe(IDataEventHandler handler, int clientId = 0)
    {
        ArgumentNullException.ThrowIfNull(handler);
        lock (_subscriberLock)
            _subscribers = [.. _subscribers, (handler, clientId)];
    }

    public void Unsubscribe(IDataEventHandler handler)
    {
        lock (_subscriberLock)
            _subscribers = _subscribers.Where(s => !ReferenceEquals(s.Handler, handler)).ToList();
    }

    /// <summary>Tells every subscriber of this event.</summary>
    public void Signal()
    {
        List<(IDataEventHandler Handler, int ClientId)> subscribers;
        lock (_subscriberLock)
            subscribers = _subscribers;
        foreach (var (handler, clientId) in subscribers)
            handler.HandleDataEvent(clientId, this);
        Signalled?.Invoke(this);
    }

    /// <summary>Sets the default value again (signalled when that is a change).</summary>
    public abstract void SetToDefault();

    /// <summary>The value as text, for the settings storage.</summary>
    public abstract string Serialize();

    /// <summary>Sets the value from text written by <see cref="Serialize"/>; false where the text does not fit.</summary>
    public abstract bool Deserialize(string text);

    /// <summary>The value, untyped.</summary>
    public abstract object DataAsObject { get; set; }
}
