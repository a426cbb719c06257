// Stand-in for Caliburn.Micro's WPF platform part (Caliburn.Micro.Platform): the dispatcher platform
// provider that Caliburn.Micro.Core's Execute and ViewAware call. Only what the camera program uses.
using System.ComponentModel;
using System.Windows.Threading;

[assembly: XmlnsDefinition("http://caliburnmicro.com", "Caliburn.Micro")]
[assembly: XmlnsPrefix("http://caliburnmicro.com", "cal")]

namespace Caliburn.Micro;

/// <summary>Runs Execute.OnUIThread and friends on the WPF dispatcher of the application.</summary>
public class XamlPlatformProvider : IPlatformProvider
{
    private readonly Dispatcher _dispatcher = Dispatcher.CurrentDispatcher;

    public bool InDesignMode => DesignerProperties.GetIsInDesignMode(new DependencyObject());

    public bool PropertyChangeNotificationsOnUIThread => true;

    private bool CheckAccess() => _dispatcher == null || _dispatcher.CheckAccess();

    public void BeginOnUIThread(Action action) => _dispatcher.BeginInvoke(action);

    public Task OnUIThreadAsync(Func<Task> action)
    {
        if (CheckAccess())
            return action();
        return _dispatcher.InvokeAsync(action).Task.Unwrap();
    }

    public void OnUIThread(Action action)
    {
        if (CheckAccess())
            action();
        else
            _dispatcher.Invoke(action);
    }

    public object GetFirstNonGeneratedView(object view)
    {
        if (view is DependencyObject d && View.GetIsGenerated(d) && view is ContentControl cc)
            return cc.Content;
        return view;
    }

    public void ExecuteOnFirstLoad(object view, Action<object> handler)
    {
        if (view is not FrameworkElement element)
            return;
        if (element.IsLoaded)
        {
            handler(element);
            return;
        }
        RoutedEventHandler loaded = null;
        loaded = (s, e) =>
        {
            element.Loaded -= loaded;
            handler(element);
        };
        element.Loaded += loaded;
    }

    public void ExecuteOnLayoutUpdated(object view, Action<object> handler)
    {
        if (view is not FrameworkElement element)
            return;
        EventHandler updated = null;
        updated = (s, e) =>
        {
            element.LayoutUpdated -= updated;
            handler(element);
        };
        element.LayoutUpdated += updated;
    }

    /// <summary>
    /// How a model closes: its conductor closes it when it has one; else a view that is a window
    /// (or anything with Close) closes, or a popup (IsOpen) hides. A view that is only part of a
    /// window leaves the window open.
    /// </summary>
    public Func<CancellationToken, Task> GetViewCloseAction(object viewModel, ICollection<object> views, bool? dialogResult)
    {
        if (viewModel is IChild { Parent: IConductor conductor })
            return ct => conductor.DeactivateItemAsync(viewModel, true, ct);

        foreach (var view in views)
        {
            if (view is Window window)
            {
                return ct =>
                {
                    if (dialogResult == null)
                    {
                        window.Close();
                        return Task.CompletedTask;
                    }
                    try
                    {
                        // Only a window shown as a dialog takes a result (and closes with it).
                        window.DialogResult = dialogResult;
                    }
                    catch (InvalidOperationException)
                    {
                        window.Close();
                    }
                    return Task.CompletedTask;
                };
            }
            var isOpen = view?.GetType().GetProperty("IsOpen");
            if (isOpen != null && isOpen.PropertyType == typeof(bool) && isOpen.CanWrite)
            {
                return ct =>
                {
                    isOpen.SetValue(view, false);
                    return Task.CompletedTask;
                };
            }
        }
        return ct => Task.CompletedTask;
    }
}
