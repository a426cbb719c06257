using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using P1Infrastructure.Logging;

namespace InSight.Virtualization;
/// <summary>
/// Extends VirtualizingCollection with asynchronous loading and cancellation support.
/// </summary>
public class AsyncVirtualizingCollection<T> : VirtualizingCollection<T>, INotifyCollectionChanged, INotifyPropertyChanged
    where T : class
{
    /// <summary>
    /// The synchronization context of the thread in which this collection was
    /// started.
    /// </summary>
    private readonly SynchronizationContext _synchronizationContext;
    /// <summary>
    /// Each new measurement gets a quarter of the weight. For example, an average of 50 and a new
    /// reading of 130 give 0.25*130 + 0.75*50 = 70 ms.
    /// </summary>
    private const double ResetDurationEmaAlpha = 0.25;
    /// <summary>
    /// Environment.TickCount64 at the last reset. It starts at 0, so the first scheduled reset
    /// normally posts with no delay.
    /// </summary>
    private long _lastResetFiredAtMs;
    /// <summary>
    /// Holds only 0 or 1. ScheduleReset sets it, and ExecuteScheduledReset clears it.
    /// </summary>
    private int _pendingResetCount;

    #region Properties
    /// <summary>
    /// The throttle is the average reset time divided by this fraction. For example, 60 ms / 0.75 =
    /// 80 ms, so at most three quarters of the time between resets goes to resetting.
    /// </summary>
    public double MaxResetLoadFraction { get; set; } = 0.75;

    /// <summary>
    /// Lower bound for the adaptive throttle. Prevents the throttle from
    /// collapsing to zero when resets are fast, which would cause every
    /// CollectionChanged storm to fire back-to-back full resets.
    /// </summary>
    public int MinThrottleMs { get; set; } = 50;

    /// <summary>
    /// Upper bound for the adaptive throttle. Prevents runaway throttle
    /// values when reset cost is very high under heavy contention.
    /// </summary>
    public int MaxThrottleMs { get; set; } = 2000;
    /// <summary>
    /// This value is used until the first reset has been measured.
    /// </summary>
    private int _resetThrottleMs = 200;

    /// <summary>
    /// EMA of observed reset durations, in milliseconds.
    /// </summary>
    private double _avgResetDurationMs = 50.0;

    /// <summary>
    /// Lock to keep the structural operations serialized
    /// </summary>
    private readonly SemaphoreSlim _collectionLock = new(1, 1);
    
    
    private bool _isLoading = false;
    /// <summary>
    /// Gets a bool representing whether the collection is loading
    /// </summary>
    public bool IsLoading
    {
        get => _isLoading;
        set
        {
            if (value != _isLoading)
            {
                _isLoading = value;
                FirePropertyChanged("IsLoading");
            }
        }
    }

    private bool _isInitializing = false;
    /// <summary>
    /// Gets a bool representing whether the collection is loading for the
    /// first time
    /// </summary>
    public bool IsInitializing
    {
        get => _isInitializing;
        set
        {
            if (value != _isInitializing)
            {
                _isInitializing = value;
                FirePropertyChanged("IsInitializing");
            }
        }
    }
    #endregion

    public AsyncVirtualizingCollection(IItemsProvider<T> itemsProvider,
        int pageSize, int pageTimeout) : base(itemsProvider, pageSize, pageTimeout)
    {
        // Capture this on the UI thread. The Send calls below use it with no null check.
        _synchronizationContext = SynchronizationContext.Current;
    }

    protected SynchronizationContext SynchronizationContext => _synchronizationContext;

    public async Task AddAsync(T item)
    {
        // Serializes provider writes. The reset is only scheduled, so the lock is released before
        // the UI refreshes.
        await _collectionLock.WaitAsync();
        try
        {
            await ItemsProvider.AddAsync(item).ConfigureAwait(false);
            // Many adds coalesce into one pending reset, which reads the count once for all of
            // them.
            ScheduleReset();
        }
        finally
        {
            _collectionLock.Release();
        }
    }

    public async Task AddListAsync(List<T> items)
    {
        // A null or empty list returns before taking the lock and schedules no reset.
        if (items == null || items.Count == 0)
        {
            return;
        }
        await _collectionLock.WaitAsync();
        try
        {
            await ItemsProvider.AddListAsync(items).ConfigureAwait(false);
            ScheduleReset();
        }
        finally
        {
            _collectionLock.Release();
        }
    }

    public async Task RemoveAsync(T item)
    {
        await _collectionLock.WaitAsync();
        try
        {
            await ItemsProvider.RemoveAsync(item).ConfigureAwait(false);
            
            // Removals skip the throttle. Send blocks, with the lock still held, until the UI
            // thread has applied the new count.
            _synchronizationContext.Send(_ =>
            {
                Count = ItemsProvider.FetchCount();
                // Emptying the cache before Reset makes the view refetch pages from the provider
                // instead of showing removed items.
                EmptyCache();
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(
                    NotifyCollectionChangedAction.Reset));
            }, null);
        }
        finally
        {
            _collectionLock.Release();
        }
    }

    public async Task RemoveListAsync(List<T> items)
    {
        await _collectionLock.WaitAsync();
        try
        {
            await ItemsProvider.RemoveListAsync(items).ConfigureAwait(false);
            
            _synchronizationContext.Send(_ =>
            {
                Count = ItemsProvider.FetchCount();
                EmptyCache();
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(
                    NotifyCollectionChangedAction.Reset));
            }, null);
        }
        finally
        {
            _collectionLock.Release();
        }
    }

    public async Task ClearAsync()
    {
        await _collectionLock.WaitAsync();
        try
        {
            await ItemsProvider.ClearAsync().ConfigureAwait(false);
            
            _synchronizationContext.Send(_ =>
            {
                Count = ItemsProvider.FetchCount();
                EmptyCache();
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
            }, null);
        }
        finally
        {
            _collectionLock.Release();
        }
    }

    #region INotifyCollectionChanged implementation

    /// <summary>
    /// Occurs when the collection changes.
    /// </summary>
    public event NotifyCollectionChangedEventHandler CollectionChanged;

    /// <summary>
    /// Raises the CollectionChanged event. You must override this to raise
    /// the event when the collection changes.
    /// </summary>
    /// <param name="e">The event arguments.</param>
    protected virtual void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
    {
        CollectionChanged?.Invoke(this, e);
    }

    /// <summary>
    /// Fires the CollectionChanged event by calling OnCollectionChanged internally
    /// with the given arguments. If you are unable to call this method when
    /// you need to fire this event (because of permissions issues, for example)
    /// you may also call OnCollectionChanged directly yourself.
    /// </summary>
    private void FireCollectionReset()
    {
        NotifyCollectionChangedEventArgs e =
        new(NotifyCollectionChangedAction.Reset);
        OnCollectionChanged(e);
    }

    /// <summary>
    /// Public because the owning panel reads this to size its throttle timer.
    /// Thread-safe via Volatile access — safe to read from a UI thread while
    /// this collection is running on a background thread.
    /// </summary>
    public int ResetThrottleMs
    {
        get => Volatile.Read(ref _resetThrottleMs);
        set => Volatile.Write(ref _resetThrottleMs, value);
    }
    
    private void ScheduleReset()
    {
        // Only the first caller since the last reset posts one. Later callers return, because that
        // pending reset's FetchCount will include their writes.
        if (Interlocked.CompareExchange(ref _pendingResetCount, 1, 0) != 0)
        {
            return;
        }
        var sinceLast = Environment.TickCount64 - Volatile.Read(ref _lastResetFiredAtMs);
        // With a 200 ms throttle, a reset 150 ms ago gives a 50 ms delay. A reset 250 ms ago or
        // more gives 0.
        var delay = sinceLast >= ResetThrottleMs ? 0 : (int)(ResetThrottleMs - sinceLast);
        PostResetAfterDelay(delay);
    }
    
    private void PostResetAfterDelay(int delayMs)
    {
        if (delayMs <= 0)
        {
            SynchronizationContext?.Post(ExecuteScheduledReset, null);
            return;
        }
        // Off-thread
        Task.Delay(delayMs).ContinueWith(_ =>
        {
            // The delay continuation runs on the thread pool, so the reset is posted back to the
            // captured context.
            SynchronizationContext?.Post(ExecuteScheduledReset, null);
        }, TaskScheduler.Default);
    }

    #endregion

    #region INotifyPropertyChanged implementation

    /// <summary>
    /// Occurs when a property changes.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Raises the PropertyChanged event. You must override this to raise
    /// the event when a property changes.
    /// </summary>
    /// <param name="e">The event arguments.</param>
    protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
    {
        PropertyChanged?.Invoke(this, e);
    }

/// <summary>
    /// Fires the PropertyChanged event by calling OnPropertyChanged internally
    /// with the given arguments. If you are unable to call this method when
    /// you need to fire this event (because of permissions issues, for example)
    /// you may also call OnPropertyChanged directly yourself.
    /// </summary>
    /// <param name="propertyName">The name of the property that changed.</param>
    private void FirePropertyChanged(string propertyName)
    {
        PropertyChangedEventArgs e =
        new (propertyName);
        OnPropertyChanged(e);
    }

    #endregion
    
    #region AsyncVirtualization

    /// <summary>
    /// Fetches the total number of items available.  This is called once at the
    /// start of virtualization in a background thread.
    /// </summary>
    protected override void LoadCount()
    {
        // Set initialzing right away so that UI won't pull items yet and errantly
        // call LoadPage before calling counting.
        if (Count == 0)
            IsInitializing = true;
        // The count is fetched on a pool thread. IsInitializing stays set until LoadCountCompleted
        // runs on the UI thread.
        ThreadPool.QueueUserWorkItem(LoadCountWork);
    }

    /// <summary>
    /// Called in a background thread to fetch the required page.
    /// </summary>
    private void LoadCountWork(object args)
    {
        int count = FetchCount();
        // Send blocks this pool thread until the UI thread has taken the count.
        _synchronizationContext.Send(LoadCountCompleted, count);
    }

    /// <summary>
    /// Called when the count feteched in a background thread is returned.
    /// Runs in the UI thread.
    /// </summary>
    protected virtual void LoadCountCompleted(object args)
    {
        int count = (int)args;
        TakeNewCount(count);
        IsInitializing = false;
    }

    private void TakeNewCount(int newCount)
    {
        // An unchanged count keeps the cache and raises no Reset.
        if (newCount != Count)
        {
            Count = newCount;

            EmptyCache();
            FireCollectionReset();
        }
    }

    /// <summary>
    /// Fired when UI requests item in collection that doesnt exist locally.
    /// 
    /// Because this updates and empties the cache it makes all items requested
    /// throughout the entire collection past this point request from this class.
    /// Which makes ability to cancel a page load no nessesary.
    /// </summary>
    /// <param name="pageIndex"></param>
    /// <param name="pageLength"></param>
    protected override void LoadPage(int pageIndex, int pageLength)
    {        
        IsLoading = true;
        // QueueUserWorkItem takes one object, so the index and length travel as an int array.
        ThreadPool.QueueUserWorkItem(LoadPageWork, new int[] { pageIndex, pageLength });
    }

    /// <summary>
    /// Called in a background thread to fetch the required page.
    /// </summary>
    private void LoadPageWork(object state)
    {
        var args = state as int[];
        var pageIndex = args[0];
        var pageLength = args[1];
        var count = 0;
        // The page fetch also returns the current count, so a page load can correct the count as
        // well.
        var page = FetchPage(pageIndex, pageLength, out count);
        _synchronizationContext.Send(LoadPageCompleted, new object[] { pageIndex, page, count });
    }

    /// <summary>
    /// Called when a page fetched in a background thread is returned.
    /// Runs in the UI thread.
    /// </summary>
    private void LoadPageCompleted(object state)
    {
        var args = state as object[];
        var pageIndex = (int)args[0];
        IList<T> page = (IList<T>)args[1];
        var pageCount = (int)args[2];
        // Order matters. A count change empties the cache, so the page must be populated after it
        // or the page would be discarded.
        TakeNewCount(pageCount);
        PopulatePage(pageIndex, page);
        IsLoading = false;
    }

    /// <summary>
    /// Refreshes the collection on the UI thread.
    /// </summary>
    public Task RefreshAsync()
    {
        // Task.Run keeps the blocking Send off the caller. The task completes once the UI has
        // refreshed. The count is not refetched.
        return Task.Run(() =>
        {
            SynchronizationContext.Send(_ =>
            {
                EmptyCache();
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(
                    NotifyCollectionChangedAction.Reset));
            }, null);
        });
    }
    /// <summary>
    /// Runs on the UI thread through Post.
    /// </summary>
    private void ExecuteScheduledReset(object? state)
    {

        // Reset the pending flag — any AddAsync after this point will schedule
        // a new reset. Then call ItemsProvider.FetchCount() inline; by the time
        // it returns, all DB writes submitted before it are already observable,
        // so we get a fresh authoritative count without needing delay/trust.
        Interlocked.Exchange(ref _pendingResetCount, 0);
        Count = ItemsProvider.FetchCount();
        EmptyCache();
        // The timestamp is taken before the handlers run, so their time counts toward the gap
        // checked by ScheduleReset.
        Volatile.Write(ref _lastResetFiredAtMs, Environment.TickCount64);

        var sw = Stopwatch.GetTimestamp();
        OnCollectionChanged(new NotifyCollectionChangedEventArgs(
            NotifyCollectionChangedAction.Reset));
        // Only the Reset handlers are timed, not FetchCount.
        var elapsedMs = (Stopwatch.GetTimestamp() - sw) * 1000.0 / Stopwatch.Frequency;

        // EMA of reset duration. Smooths out spikes from one-off slow queries
        // (cold cache, GC pause, etc.) so the throttle isn't yanked around by
        // a single outlier.
        _avgResetDurationMs = (ResetDurationEmaAlpha * elapsedMs)
                              + ((1.0 - ResetDurationEmaAlpha) * _avgResetDurationMs);

        //The idea behind this strategy is to target a fixed fraction of the
        //  main thread's capacity devoted to collection resets.
        var target = _avgResetDurationMs / MaxResetLoadFraction;
        // The result is clamped and truncated. For example, an average of 20 gives 26.7, raised to
        // 50; an average of 1800 gives 2400, capped at 2000.
        var clamped = (int)Math.Clamp(target, MinThrottleMs, MaxThrottleMs);
        ResetThrottleMs = clamped;

        Logger.LogDebug($"Throttle updated: {ResetThrottleMs} ms");
    }
    #endregion

}

/// <summary>
/// A page holds placeholders with consecutive indices starting at firstIndex. TouchTime is set when
/// the page is created.
/// </summary>
public class DataPage<T> where T : class
{
    /// <summary>
    /// Initializes a new instance of the DataPage class, populating it with
    /// empty DataWrapper items ready to be filled with data.
    /// </summary>
    public DataPage(int firstIndex, int pageLength)
    {
        Items = new List<DataWrapper<T>>(pageLength);
        for (var i = 0; i < pageLength; i++ )
            Items.Add(new DataWrapper<T>(firstIndex + i));
        TouchTime = DateTime.Now;
    }

    #region Properties  
    public IList<DataWrapper<T>> Items { get; set; }

    public DateTime TouchTime { get; set; }

    /// <summary>
    /// True if any wrapper is in use. A page with no items is never in use.
    /// </summary>
    public bool IsInUse
    {
        get
        {
            for (var i = 0; i < Items.Count; i++)
                if (Items[i].IsInUse)
                    return true;
            return false;
        }
    }
    #endregion

    /// <summary>
    /// Populates the list with the items from the list supplied. Any
    /// unused placeholders in the target list are removed. Any additional
    /// items are added to the list.
    /// </summary>
    public void Populate(IList<T> newItems)
    {
        // For example, with placeholders 10–14: three items fill 10–12 and remove 13–14, and seven
        // items fill 10–14 and add 15 and 16.
        var lastIndex = 0;
        var i = 0;
        for (; i < newItems.Count; i++)
        {
            if (i >= Items.Count)
                break;
            Items[i].Data = newItems[i];
            lastIndex = Items[i].Index;
        }
        for (; i < newItems.Count; i++)
        {
            lastIndex++;
            Items.Add(new DataWrapper<T>(lastIndex) { Data = newItems[i] });
        }
        // Remove unused trailing placeholders.
        while (i < Items.Count)
            Items.RemoveAt(Items.Count - 1);
    }}
