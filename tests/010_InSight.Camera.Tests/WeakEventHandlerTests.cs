/*
 * Checks that a property-changed subscription made through WeakEventHandler does not keep its
 * listener alive. A listener is subscribed inside a separate, non-inlined method, and a forced
 * collection follows. The test then expects three things: the listener is gone, the handler
 * stopped firing, and the source holds no delegates.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using EngineUtils;

namespace InSight.Camera.Tests;

public class WeakEventHandlerTests
{
    class Source : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        public int SubscriberCount => PropertyChanged?.GetInvocationList().Length ?? 0;
        public void Raise(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }

    class Listener
    {
        public List<string> Seen { get; } = [];
    }

    /// <summary>
    /// NoInlining keeps the listener local inside this frame, so once this method returns nothing
    /// on the test's stack still roots it and GC.Collect can reclaim it.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static WeakReference Subscribe(Source source, List<string> seen)
    {
        var listener = new Listener();
        WeakEventHandler.PropertyChanged(source, listener, (_, l, args) => { l.Seen.Add(args.PropertyName); seen.Add(args.PropertyName); });
        source.Raise("Name");
        return new WeakReference(listener);
    }

    [Fact]
    public void TheHandlerRunsWhileTheListenerLivesAndLetsItGo()
    {
        var source = new Source();
        var seen = new List<string>();
        var listener = Subscribe(source, seen);

        GC.Collect();
        GC.WaitForPendingFinalizers();
        // Raising after the collection is what lets the weak handler find its target dead; the
        // test expects it to detach itself here, leaving SubscriberCount at zero.
        source.Raise("Later");

        Assert.False(listener.IsAlive);
        Assert.Equal(["Name"], seen);
        Assert.Equal(0, source.SubscriberCount);
    }
}
