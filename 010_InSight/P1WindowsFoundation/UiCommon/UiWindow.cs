using System.Windows.Input;
using Caliburn.Micro;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiTitleBar;

namespace P1WindowsFoundation.UiCommon;

/// <summary>
/// The model of a window of the program: its title, its local shortcuts (run while the window has
/// the keyboard), and the global shortcuts it registers with the keyboard manager.
/// </summary>
public class UiWindow : Screen
{
    private readonly IPreviewKeyboardHandler _keyboardHandler;
    private readonly ShortcutTable<KeyList> _local = new();
    private string _windowTitle;

    public UiWindow(string name, string title, IPreviewKeyboardHandler keyboardHandler)
    {
        Name = name;
        _windowTitle = title;
        DisplayName = title;
        _keyboardHandler = keyboardHandler;
    }

    public string Name { get; }

    public string WindowTitle
    {
        get => _windowTitle;
        set
        {
            if (Set(ref _windowTitle, value))
                DisplayName = value;
        }
    }

    /// <summary>While false, the window's own shortcuts do not run.</summary>
    public bool IsShortcutKeysEnabled { get; set; } = true;

    /// <summary>The window showing this model, once it is shown.</summary>
    public System.Windows.Window Window { get; private set; }

    public Dictionary<string, List<KeyList>> LocalKeyList => _local.ToDictionary();

    /// <summary>Adds shortcuts under a group name (e.g. a view's title).</summary>
    public void AddLocalShortcut(string group, List<KeyList> keys)
    {
        if (keys != null)
            _local.Add(group, keys);
    }

    public void AddLocalShortcut(string group, Key key, Action action, string helpText, ModifierKeys modifierKeys = ModifierKeys.None) =>
        _local.Add(group, new[] { new KeyList { Key = key, ModifierKeys = modifierKeys, Action = action, HelpText = helpText ?? "" } });

    /// <summary>Removes every shortcut of a group.</summary>
    public void RemoveLocalShortcut(string group) => _local.Remove(group);

    public void AddGlobalShortcut(string name, Key key, Action action, string helpText, ModifierKeys modifierKeys = ModifierKeys.None) =>
        _keyboardHandler?.AddGlobalShortcut(name, key, action, helpText, modifierKeys);

    public void RemoveGlobalShortcut(string name) => _keyboardHandler?.RemoveGlobalShortcut(name);

    /// <summary>Shows the window over the others, restoring it when minimised.</summary>
    public void BringToFront()
    {
        if (Window == null)
            return;
        if (Window.WindowState == WindowState.Minimized)
            Window.WindowState = WindowState.Normal;
        Window.Activate();
        Window.Topmost = true;
        Window.Topmost = false;
        Window.Focus();
    }

    protected override void OnViewAttached(object view, object context)
    {
        base.OnViewAttached(view, context);
        if (view is System.Windows.Window window)
            AttachWindow(window);
        else if (view is FrameworkElement element)
            element.Loaded += (_, _) => AttachWindow(System.Windows.Window.GetWindow(element));
    }

    private void AttachWindow(System.Windows.Window window)
    {
        if (window == null || window == Window)
            return;
        Window = window;
        window.PreviewKeyDown += OnWindowPreviewKeyDown;
        window.KeyUp += OnWindowKeyUp;
        window.Closed += (_, _) =>
        {
            window.PreviewKeyDown -= OnWindowPreviewKeyDown;
            window.KeyUp -= OnWindowKeyUp;
            if (Window == window)
                Window = null;
        };
    }

    private void OnWindowPreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (e.Handled)
            return;
        var key = e.Key == Key.System ? e.SystemKey : e.Key;
        var modifiers = Keyboard.Modifiers;
        // Plain typing into a text field stays with the field.
        if (KeyboardUtils.IsTextInput(e.OriginalSource) && (modifiers & (ModifierKeys.Control | ModifierKeys.Alt)) == 0 && key != Key.Escape)
            return;
        if (IsShortcutKeysEnabled)
        {
            var entry = _local.Find((int)key, (int)modifiers);
            if (entry?.Action != null)
            {
                entry.Action();
                e.Handled = true;
                return;
            }
        }
        _keyboardHandler?.HandlePreviewKeyDown(e);
    }

    private void OnWindowKeyUp(object sender, KeyEventArgs e) => _keyboardHandler?.HandleKeyUp(e);
}

/// <summary>The frame of a window whose content is another model: its title bar and the window, once loaded.</summary>
public class UiWindowViewModel : UiWindow
{
    public UiWindowViewModel(string name, string title, IPreviewKeyboardHandler keyboardHandler, object content = null)
        : base(name, title, keyboardHandler)
    {
        Content = content;
    }

    public object Content { get; }

    public TitleBarViewModel TitleBar { get; private set; }

    /// <summary>Raised when the view has loaded and the title bar exists.</summary>
    public event Action OnLoadedEvent;

    protected override void OnViewLoaded(object view)
    {
        base.OnViewLoaded(view);
        TitleBar = new TitleBarViewModel(this, () => TryCloseAsync(), false);
        NotifyOfPropertyChange(nameof(TitleBar));
        OnLoadedEvent?.Invoke();
    }
}
