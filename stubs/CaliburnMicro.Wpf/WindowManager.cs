// Stand-in for Caliburn.Micro's WPF platform part: IWindowManager and its window manager, which show a
// view model in a window (its own view if that is a Window, else a plain window around it).
namespace Caliburn.Micro;

public interface IWindowManager
{
    Task<bool?> ShowDialogAsync(object rootModel, object context = null, IDictionary<string, object> settings = null);

    Task ShowWindowAsync(object rootModel, object context = null, IDictionary<string, object> settings = null);
}

public class WindowManager : IWindowManager
{
    public virtual async Task<bool?> ShowDialogAsync(object rootModel, object context = null, IDictionary<string, object> settings = null)
    {
        var window = await CreateWindowAsync(rootModel, true, context, settings);
        return window.ShowDialog();
    }

    public virtual async Task ShowWindowAsync(object rootModel, object context = null, IDictionary<string, object> settings = null)
    {
        var window = await CreateWindowAsync(rootModel, false, context, settings);
        window.Show();
    }

    protected virtual async Task<Window> CreateWindowAsync(object rootModel, bool isDialog, object context, IDictionary<string, object> settings)
    {
        var view = ViewLocator.LocateForModel(rootModel, null, context);
        var window = view as Window;
        if (window == null)
        {
            window = new Window
            {
                Content = view,
                SizeToContent = SizeToContent.WidthAndHeight,
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
            };
            View.SetIsGenerated(window, true);
        }
        // Only the application's active window is taken as owner, and a view that is itself a
        // Window gets that owner even when it is not shown as a dialog. Caliburn.Micro's window
        // manager differs on three points. It falls back to the application's main window when no
        // window is active. It gives a Window view an owner only for dialogs. It centres a
        // generated window without an owner on the screen.
        var owner = Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive);
        if (owner != null && owner != window)
            window.Owner = owner;

        ViewModelBinder.Bind(rootModel, view, context);
        if (rootModel is IHaveDisplayName named && !System.Windows.Data.BindingOperations.IsDataBound(window, Window.TitleProperty))
            window.SetBinding(Window.TitleProperty, new System.Windows.Data.Binding(nameof(IHaveDisplayName.DisplayName)) { Source = named, Mode = System.Windows.Data.BindingMode.OneWay });

        if (settings != null)
        {
            foreach (var pair in settings)
                window.GetType().GetProperty(pair.Key)?.SetValue(window, pair.Value);
        }

        new WindowConductor(rootModel, window);
        if (rootModel is IActivate activate)
            await activate.ActivateAsync();
        return window;
    }

    /// <summary>Ties the window's closing to the model's guard, deactivation and close.</summary>
    private sealed class WindowConductor
    {
        private readonly object _model;
        private readonly Window _view;
        private bool _deactivatingFromView;
        private bool _deactivatingFromViewModel;
        private bool _actuallyClosing;

        public WindowConductor(object model, Window view)
        {
            _model = model;
            _view = view;
            if (model is IDeactivate deactivatable)
            {
                view.Closed += Closed;
                deactivatable.Deactivated += Deactivated;
            }
            if (model is IGuardClose)
                view.Closing += Closing;
        }

        private async void Closed(object sender, EventArgs e)
        {
            _view.Closed -= Closed;
            _view.Closing -= Closing;
            if (_deactivatingFromViewModel)
                return;
            _deactivatingFromView = true;
            await ((IDeactivate)_model).DeactivateAsync(true);
            _deactivatingFromView = false;
        }

        private Task Deactivated(object sender, DeactivationEventArgs e)
        {
            if (!e.WasClosed)
                return Task.CompletedTask;
            ((IDeactivate)_model).Deactivated -= Deactivated;
            if (_deactivatingFromView)
                return Task.CompletedTask;
            _deactivatingFromViewModel = true;
            _actuallyClosing = true;
            _view.Close();
            _actuallyClosing = false;
            _deactivatingFromViewModel = false;
            return Task.CompletedTask;
        }

        private async void Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (e.Cancel)
                return;
            if (_actuallyClosing)
            {
                _actuallyClosing = false;
                return;
            }
            var guard = (IGuardClose)_model;
            var task = guard.CanCloseAsync(CancellationToken.None);
            if (task.IsCompleted)
            {
                e.Cancel = !task.Result;
                return;
            }
            e.Cancel = true;
            if (await task)
            {
                _actuallyClosing = true;
                _view.Close();
            }
        }
    }
}
