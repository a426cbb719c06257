using System.Windows.Input;
using System.Windows.Media;
using Caliburn.Micro;

namespace P1WindowsFoundation.Window;

/// <summary>A screen that holds the caption of its close button.</summary>
public class ClosableViewModel : Screen
{
    public ClosableViewModel(string closeText)
    {
        CloseText = closeText;
    }

    public string CloseText { get; set; }
}

/// <summary>Shows the wait cursor over the whole program until disposed.</summary>
public class UiBusyCursor : IDisposable
{
    private static int _count;
    private bool _disposed;

    public UiBusyCursor()
    {
        if (Interlocked.Increment(ref _count) == 1)
            Set(Cursors.Wait);
    }

    public void Dispose()
    {
        if (_disposed)
            return;
        _disposed = true;
        if (Interlocked.Decrement(ref _count) == 0)
            Set(null);
    }

    private static void Set(Cursor cursor)
    {
        var dispatcher = Application.Current?.Dispatcher;
        if (dispatcher == null)
            return;
        if (dispatcher.CheckAccess())
            Mouse.OverrideCursor = cursor;
        else
            dispatcher.BeginInvoke(() => Mouse.OverrideCursor = cursor);
    }
}

/// <summary>The wait cursor for a piece of work; the same as <see cref="UiBusyCursor"/>.</summary>
public class BusyCursor : UiBusyCursor
{
}

/// <summary>Gives a borderless window rounded corners.</summary>
public static class WindowCornerHelper
{
    public static void ApplyRoundedCorners(System.Windows.Window window, double radius = 8)
    {
        if (window == null)
            return;
        void Clip()
        {
            if (window.ActualWidth > 0 && window.ActualHeight > 0 && window.Content is UIElement content)
                content.Clip = new RectangleGeometry(new Rect(0, 0, window.ActualWidth, window.ActualHeight), radius, radius);
        }
        window.SizeChanged += (_, _) => Clip();
        window.Loaded += (_, _) => Clip();
        Clip();
    }
}
