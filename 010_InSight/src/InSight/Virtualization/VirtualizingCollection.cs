using System.Collections;

namespace InSight.Virtualization;

/// <summary>
/// A read-only list over an items provider that loads its items a page at a time, when an index in
/// that page is first read. Each index gives a DataWrapper that the page fills once loaded. Pages
/// that no bound element uses are dropped after the page timeout.
/// </summary>
public class VirtualizingCollection<T> : IList<DataWrapper<T>>, IList where T : class
{
    private readonly Dictionary<int, DataPage<T>> _pages = new();
    private int _count = -1;

    public VirtualizingCollection(IItemsProvider<T> itemsProvider, int pageSize = 100, int pageTimeout = 10000)
    {
        ItemsProvider = itemsProvider;
        PageSize = pageSize;
        PageTimeout = pageTimeout;
    }

    public IItemsProvider<T> ItemsProvider { get; }

    public int PageSize { get; }

    /// <summary>Milliseconds an unused page stays cached.</summary>
    public long PageTimeout { get; }

    /// <summary>The number of items; the first read starts counting (LoadCount).</summary>
    public virtual int Count
    {
        get
        {
            if (_count == -1)
            {
                _count = 0;
                LoadCount();
            }
            return _count;
        }
        protected set { _count = value; }
    }

    public DataWrapper<T> this[int index]
    {
        get
        {
            var pageIndex = index / PageSize;
            var pageOffset = index % PageSize;
            RequestPage(pageIndex);
            // Near the end of a page the next one is asked for too, and near the start the previous.
            if (pageOffset > PageSize / 2 && pageIndex < Count / PageSize)
                RequestPage(pageIndex + 1);
            if (pageOffset < PageSize / 2 && pageIndex > 0)
                RequestPage(pageIndex - 1);
            CleanUpPages();
            var page = _pages[pageIndex];
            return pageOffset < page.Items.Count ? page.Items[pageOffset] : null;
        }
        set { throw new NotSupportedException(); }
    }

    object IList.this[int index]
    {
        get { return this[index]; }
        set { throw new NotSupportedException(); }
    }

    public bool IsReadOnly => true;

    public bool IsFixedSize => false;

    public object SyncRoot => this;

    public bool IsSynchronized => false;

    public IEnumerator<DataWrapper<T>> GetEnumerator()
    {
        for (var i = 0; i < Count; i++)
            yield return this[i];
    }

    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

    public int IndexOf(DataWrapper<T> item) => item?.Index ?? -1;

    int IList.IndexOf(object value) => IndexOf(value as DataWrapper<T>);

    /// <summary>The data items are matched by their wrappers' index, so any wrapper of this list is contained.</summary>
    public bool Contains(DataWrapper<T> item) => item != null && item.Index >= 0 && item.Index < Count;

    bool IList.Contains(object value) => Contains(value as DataWrapper<T>);

    public void CopyTo(DataWrapper<T>[] array, int arrayIndex)
    {
        for (var i = 0; i < Count; i++)
            array[arrayIndex + i] = this[i];
    }

    void ICollection.CopyTo(Array array, int index) => CopyTo((DataWrapper<T>[])array, index);

    public void Add(DataWrapper<T> item) => throw new NotSupportedException();

    int IList.Add(object value) => throw new NotSupportedException();

    public void Insert(int index, DataWrapper<T> item) => throw new NotSupportedException();

    void IList.Insert(int index, object value) => throw new NotSupportedException();

    public bool Remove(DataWrapper<T> item) => throw new NotSupportedException();

    void IList.Remove(object value) => throw new NotSupportedException();

    public void RemoveAt(int index) => throw new NotSupportedException();

    public void Clear() => throw new NotSupportedException();

    /// <summary>Drops cached pages that have timed out and that no bound element uses.</summary>
    public void CleanUpPages()
    {
        var now = DateTime.Now;
        foreach (var key in _pages.Keys.ToList())
        {
            var page = _pages[key];
            if (!page.IsInUse && (now - page.TouchTime).TotalMilliseconds > PageTimeout)
                _pages.Remove(key);
        }
    }

    /// <summary>Forgets every cached page.</summary>
    protected void EmptyCache()
    {
        _pages.Clear();
    }

    /// <summary>Fills a page with loaded items.</summary>
    protected virtual void PopulatePage(int pageIndex, IList<T> page)
    {
        if (_pages.TryGetValue(pageIndex, out var dataPage))
            dataPage.Populate(page);
    }

    protected virtual void RequestPage(int pageIndex)
    {
        if (!_pages.ContainsKey(pageIndex))
        {
            // The remaining item count gives the length of the last page.
            var pageLength = Math.Min(PageSize, Count - pageIndex * PageSize);
            var page = new DataPage<T>(pageIndex * PageSize, Math.Max(pageLength, 0));
            _pages.Add(pageIndex, page);
            LoadPage(pageIndex, pageLength);
        }
        else
        {
            _pages[pageIndex].TouchTime = DateTime.Now;
        }
    }

    /// <summary>Loads the count; synchronous here, overridden to load in the background.</summary>
    protected virtual void LoadCount()
    {
        Count = FetchCount();
    }

    /// <summary>Loads a page; synchronous here, overridden to load in the background.</summary>
    protected virtual void LoadPage(int pageIndex, int pageLength)
    {
        PopulatePage(pageIndex, FetchPage(pageIndex, pageLength, out var count));
        Count = count;
    }

    protected IList<T> FetchPage(int pageIndex, int pageLength, out int count) =>
        ItemsProvider.FetchRange(pageIndex * PageSize, pageLength, out count);

    protected int FetchCount() => ItemsProvider.FetchCount();
}
