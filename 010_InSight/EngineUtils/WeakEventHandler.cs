using System.ComponentModel;

namespace EngineUtils;

/// <summary>
/// Event subscriptions that do not keep their listener alive: the source holds the listener only
/// weakly, and once the listener is collected the subscription removes itself at the next event.
/// </summary>
public static class WeakEventHandler
{
    /// <summary>
    /// Calls <paramref name="handler"/> with the source, the listener and the event's arguments on each
    /// PropertyChanged of <paramref name="source"/>, for as long as <paramref name="listener"/> lives.
    /// The handler should reach the listener through its second argument, not capture it.
    /// </summary>
    public static void PropertyChanged<TSource, TListener>(TSource source, TListener listener,
        Action<TSource, TListener, PropertyChangedEventArgs> handler)
        where TSource : class
        where TListener : class
    {
        if (source is not INotifyPropertyChanged notifier)
            throw new ArgumentException($"{typeof(TSource).Name} raises no PropertyChanged", nameof(source));
        ArgumentNullException.ThrowIfNull(handler);
        var weakListener = new WeakReference<TListener>(listener);
        PropertyChangedEventHandler forward = null;
        forward = (sender, args) =>
        {
            if (weakListener.TryGetTarget(out var target))
                handler(source, target, args);
            else
                notifier.PropertyChanged -= forward;
        };
        notifier.PropertyChanged += forward;
    }
}
