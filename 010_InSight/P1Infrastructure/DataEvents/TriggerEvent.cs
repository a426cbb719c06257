namespace P1Infrastructure.DataEvents;

/// <summary>A named event without a value: each <see cref="DataEventBase.Signal"/> tells the subscribers.</summary>
public class TriggerEvent : DataEventBase
{
    public TriggerEvent(string name) : base(name) { }

    public override void SetToDefault() { }
    public override string Serialize() => string.Empty;
    public override bool Deserialize(string text) => true;
    public override object DataAsObject { get => null; set { } }
}
