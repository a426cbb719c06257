// Stand-in for Microsoft.Xaml.Behaviors.Wpf (not served): attachable objects, behaviors, and the
// event-trigger base that the camera program's RoutedEventTrigger derives from.
using System.Windows.Media.Animation;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/xaml/behaviors", "Microsoft.Xaml.Behaviors")]

namespace Microsoft.Xaml.Behaviors;

/// <summary>An object that can be attached to one DependencyObject.</summary>
public abstract class AttachableObject : Animatable
{
    private DependencyObject _associatedObject;

    protected DependencyObject AssociatedObject => _associatedObject;

    public void Attach(DependencyObject dependencyObject)
    {
        if (dependencyObject == _associatedObject)
            return;
        if (_associatedObject != null)
            throw new InvalidOperationException("An instance can be attached to one object only.");
        _associatedObject = dependencyObject;
        OnAttached();
    }

    public void Detach()
    {
        OnDetaching();
        _associatedObject = null;
    }

    protected virtual void OnAttached() { }

    protected virtual void OnDetaching() { }

    protected override Freezable CreateInstanceCore() => (Freezable)Activator.CreateInstance(GetType());
}

/// <summary>A behavior attached to an element.</summary>
public abstract class Behavior : AttachableObject
{
    public new DependencyObject AssociatedObject => base.AssociatedObject;
}

public abstract class Behavior<T> : Behavior where T : DependencyObject
{
    public new T AssociatedObject => (T)base.AssociatedObject;
}

/// <summary>An action that a trigger invokes.</summary>
public abstract class TriggerAction : AttachableObject
{
    public bool IsEnabled { get; set; } = true;

    internal void CallInvoke(object parameter)
    {
        if (IsEnabled)
            Invoke(parameter);
    }

    protected abstract void Invoke(object parameter);
}

/// <summary>A trigger that invokes its actions.</summary>
[ContentProperty(nameof(Actions))]
public abstract class TriggerBase : AttachableObject
{
    public List<TriggerAction> Actions { get; } = new();

    public event EventHandler<PreviewInvokeEventArgs> PreviewInvoke;

    protected void InvokeActions(object parameter)
    {
        var preview = new PreviewInvokeEventArgs();
        PreviewInvoke?.Invoke(this, preview);
        if (preview.Cancelling)
            return;
        foreach (var action in Actions)
            action.CallInvoke(parameter);
    }
}

public class PreviewInvokeEventArgs : EventArgs
{
    public bool Cancelling { get; set; }
}

/// <summary>A trigger that fires its actions when an event of its source is raised.</summary>
public abstract class EventTriggerBase : TriggerBase
{
    protected abstract string GetEventName();

    /// <summary>Called when the event fires; invokes the actions with the event arguments.</summary>
    protected virtual void OnEvent(EventArgs eventArgs) => InvokeActions(eventArgs);
}

public abstract class EventTriggerBase<T> : EventTriggerBase where T : class
{
    public new T AssociatedObject => base.AssociatedObject as T;
}
