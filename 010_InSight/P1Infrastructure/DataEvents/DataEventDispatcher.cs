#if WPF
using System.Windows.Threading;
#endif

namespace P1Infrastructure.DataEvents;

/// <summary>
/// Hands the data events on to a handler on the thread it belongs to: subscribe the dispatcher in
/// the handler's place, and the events reach the handler through the WPF dispatcher (or the
/// synchronization context) that was current where the dispatcher was made.
/// </summary>
public class DataEventDispatcher : IDataEventHandler
{
    private readonly IDataEventHandler _handler;
    private readonly SynchronizationContext _context;
#if WPF
    private readonly Dispatcher _dispatcher;
    private readonly DispatcherPriority _priority;

    public DataEventDispatcher(IDataEventHandler handler, Dispatcher dispatcher, DispatcherPriority priority = DispatcherPriority.Normal)
    {
        _handler = handler;
        _context = SynchronizationContext.Current;
        _dispatcher = dispatcher;
        _priority = priority;
    }

    public DataEventDispatcher(IDataEventHandler handler) : this(handler, Dispatcher.CurrentDispatcher) { }
#else
    public DataEventDispatcher(IDataEventHandler handler)
    {
        _handler = handler;
        _context = SynchronizationContext.Current;
    }
#endif

    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
#if WPF
        if (_dispatcher != null)
        {
            if (_dispatcher.CheckAccess())
                _handler.HandleDataEvent(clientId, dataEvent);
            else
                _dispatcher.BeginInvoke(_priority, new Action(() => _handler.HandleDataEvent(clientId, dataEvent)));
            return;
        }
#endif
        if (_context != null && _context != SynchronizationContext.Current)
            _context.Post(_ => _handler.HandleDataEvent(clientId, dataEvent), null);
        else
            _handler.HandleDataEvent(clientId, dataEvent);
    }
}
