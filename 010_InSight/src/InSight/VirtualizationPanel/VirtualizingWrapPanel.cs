/*
 * A WrapPanel that reports which of its children lie inside the viewport of the nearest enclosing
 * ScrollViewer. The viewer is looked up on Loaded. Both its ScrollChanged and the panel's
 * LayoutUpdated call ReportVisibleItems, which raises VisibleItemsEvent only when the first or
 * last index has changed. Measure passes of all panels share two static counters, read by
 * LogMeasureStats and zeroed by ResetMeasureStats.
 */
using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Media;
using P1Infrastructure.Logging;

namespace InSight.VirtualizationPanel;

/// <summary>The first and last item index a panel shows.</summary>
public class VisibleItemsEventArgs : EventArgs
{
    public VisibleItemsEventArgs(int firstIndex, int lastIndex)
    {
        FirstIndex = firstIndex;
        LastIndex = lastIndex;
    }

    public int FirstIndex { get; }

    public int LastIndex { get; }
}

/// <summary>
/// A wrap panel of equally sized items (the size SetItemSize gives, else each item's own). After
/// each layout or scroll it reports the range of items inside the scroll viewer's viewport
/// (VisibleItemsEvent), so the list can prepare just those. Measure passes are counted and timed
/// for the log (ResetMeasureStats, LogMeasureStats).
/// </summary>
public class VirtualizingWrapPanel : WrapPanel
{
    private static long _measureCount;
    private static long _measureTicks;
    private ScrollViewer _scrollViewer;
    private int _lastFirst = -1;
    private int _lastLast = -1;

    public VirtualizingWrapPanel()
    {
        Loaded += (_, _) =>
        {
            // Until Loaded has run, _scrollViewer is null and LayoutUpdated reports nothing.
            _scrollViewer = FindScrollViewer(this);
            if (_scrollViewer != null)
                _scrollViewer.ScrollChanged += (_, _) => ReportVisibleItems();
        };
        LayoutUpdated += (_, _) => ReportVisibleItems();
    }

    public event EventHandler<VisibleItemsEventArgs> VisibleItemsEvent;

    public static void ResetMeasureStats()
    {
        Interlocked.Exchange(ref _measureCount, 0);
        Interlocked.Exchange(ref _measureTicks, 0);
    }

    public static void LogMeasureStats()
    {
        var count = Interlocked.Read(ref _measureCount);
        // Stopwatch ticks times 1000 divided by Stopwatch.Frequency gives milliseconds. For
        // example, 5,000,000 ticks at 10,000,000 per second is 500.0 ms.
        var ms = Interlocked.Read(ref _measureTicks) * 1000.0 / Stopwatch.Frequency;
        Logger.LogDebug($"VirtualizingWrapPanel: {count} measure passes, {ms:0.0} ms");
    }

    /// <summary>Gives every item the same size.</summary>
    public void SetItemSize(Size size)
    {
        // A size with a zero or negative side keeps the previous ItemWidth and ItemHeight, but a
        // new measure is still forced.
        if (size.Width > 0 && size.Height > 0)
        {
            ItemWidth = size.Width;
            ItemHeight = size.Height;
        }
        InvalidateMeasure();
    }

    protected override Size MeasureOverride(Size constraint)
    {
        var start = Stopwatch.GetTimestamp();
        var size = base.MeasureOverride(constraint);
        Interlocked.Increment(ref _measureCount);
        Interlocked.Add(ref _measureTicks, Stopwatch.GetTimestamp() - start);
        return size;
    }

    private void ReportVisibleItems()
    {
        if (_scrollViewer == null || InternalChildren.Count == 0)
            return;
        int first = -1, last = -1;
        var viewport = new Rect(0, 0, _scrollViewer.ViewportWidth, _scrollViewer.ViewportHeight);
        // Each visible child's bounds are moved into the scroll viewer's coordinates and tested
        // against a rectangle at 0,0 of the viewport's size. Children that are not visible are
        // skipped.
        for (var i = 0; i < InternalChildren.Count; i++)
        {
            var child = InternalChildren[i];
            if (!child.IsVisible)
                continue;
            var bounds = child.TransformToAncestor(_scrollViewer).TransformBounds(new Rect(child.RenderSize));
            if (!bounds.IntersectsWith(viewport))
            {
                // Children are taken in layout order, so the first child outside the viewport
                // after an in-view run ends the scan.
                if (first >= 0)
                    break;
                continue;
            }
            if (first < 0)
                first = i;
            last = i;
        }
        // When no child is in view, nothing is raised and the last reported range stays stored.
        if (first < 0 || (first == _lastFirst && last == _lastLast))
            return;
        _lastFirst = first;
        _lastLast = last;
        VisibleItemsEvent?.Invoke(this, new VisibleItemsEventArgs(first, last));
    }

    private static ScrollViewer FindScrollViewer(DependencyObject element)
    {
        for (var current = VisualTreeHelper.GetParent(element); current != null; current = VisualTreeHelper.GetParent(current))
        {
            if (current is ScrollViewer viewer)
                return viewer;
        }
        return null;
    }
}
