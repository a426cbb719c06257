/*
 * Builds a window title bar in code and backs it with a model. TitleBar lays out a DockPanel whose
 * bindings read a TitleBarViewModel from its DataContext. Button clicks and left-button presses
 * look that model up when they happen and call Minimize, Maximize, Close or DragMove. Those act on
 * the window behind the given UiWindow when there is one, while Close only runs the delegate
 * passed to the constructor. Without a TitleBarViewModel as DataContext, every click is ignored.
 */
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Caliburn.Micro;
using P1WindowsFoundation.UiCommon;

namespace P1WindowsFoundation.UiTitleBar;

/// <summary>
/// The model of a window's title bar: the title, the open project (red while it needs attention)
/// and the minimise, maximise and close buttons.
/// </summary>
public class TitleBarViewModel : PropertyChangedBase
{
    /// <summary>
    /// May be null; Minimize, Maximize and DragMove then do nothing.
    /// </summary>
    private readonly UiWindow _window;
    private readonly Action _close;
    private string _windowTitle;
    private string _openProject = "";
    private bool _isProjectRed;
    private Visibility _minimizeButtonVisibility = Visibility.Visible;
    private Visibility _maximizeButtonVisibility;
    private Visibility _closeButtonVisibility = Visibility.Visible;

    /// <param name="window">The window the bar belongs to.</param>
    /// <param name="close">What the close button does.</param>
    /// <param name="closeOnly">True for a window that is not resized: no maximise button.</param>
    /// <param name="title">The title; the window's title when null or empty.</param>
    public TitleBarViewModel(UiWindow window, Action close, bool closeOnly = false, string title = null)
    {
        _window = window;
        _close = close;
        // Precedence makes this (window?.WindowTitle ?? ""). A null title with a window titled
        // "Main" gives "Main", "" with no window gives "", and any non-empty title is used as
        // given.
        _windowTitle = string.IsNullOrEmpty(title) ? window?.WindowTitle ?? "" : title;
        // Collapsed rather than Hidden, so the DockPanel gives the button no space. The
        // double-click maximise in TitleBar also reads this value.
        _maximizeButtonVisibility = closeOnly ? Visibility.Collapsed : Visibility.Visible;
    }

    public string WindowTitle
    {
        get => _windowTitle;
        // Caliburn's Set raises PropertyChanged, which the bindings in TitleBar need in order to
        // update.
        set => Set(ref _windowTitle, value);
    }

    public string OpenProject
    {
        get => _openProject;
        set => Set(ref _openProject, value);
    }

    public bool IsProjectRed
    {
        get => _isProjectRed;
        // Drives the DataTrigger that paints the project text red; false falls back to the default
        // foreground.
        set => Set(ref _isProjectRed, value);
    }

    public Visibility MinimizeButtonVisibility
    {
        get => _minimizeButtonVisibility;
        set => Set(ref _minimizeButtonVisibility, value);
    }

    public Visibility MaximizeButtonVisibility
    {
        get => _maximizeButtonVisibility;
        set => Set(ref _maximizeButtonVisibility, value);
    }

    public Visibility CloseButtonVisibility
    {
        get => _closeButtonVisibility;
        set => Set(ref _closeButtonVisibility, value);
    }

    public void Minimize()
    {
        if (_window?.Window != null)
            _window.Window.WindowState = WindowState.Minimized;
    }

    public void Maximize()
    {
        if (_window?.Window != null)
            _window.Window.WindowState = _window.Window.WindowState == WindowState.Maximized ? WindowState.Normal : WindowState.Maximized;
    }

    public void Close() => _close?.Invoke();

    public void DragMove()
    {
        // WPF's Window.DragMove throws unless the left button is down, so the button state is
        // checked first.
        if (_window?.Window != null && Mouse.LeftButton == MouseButtonState.Pressed)
            _window.Window.DragMove();
    }
}

/// <summary>The title bar control; its DataContext is a <see cref="TitleBarViewModel"/>.</summary>
public class TitleBar : UserControl
{
    public TitleBar()
    {
        // A transparent rather than null background makes empty parts of the bar hit-testable, so
        // presses there reach the drag handler.
        var panel = new DockPanel { LastChildFill = true, Background = Brushes.Transparent };
        // Right-docked children stack inward in the order added: close is outermost, then
        // maximise, then minimise. They must come before the text blocks, because LastChildFill
        // gives the remaining space to the project text added last.
        panel.Children.Add(Button("\u2715", "CloseButtonVisibility", m => m.Close()));
        panel.Children.Add(Button("\u25A1", "MaximizeButtonVisibility", m => m.Maximize()));
        panel.Children.Add(Button("\u2013", "MinimizeButtonVisibility", m => m.Minimize()));

        var title = new TextBlock { Margin = new Thickness(8, 4, 8, 4), VerticalAlignment = VerticalAlignment.Center, FontWeight = FontWeights.SemiBold };
        title.SetBinding(TextBlock.TextProperty, new Binding(nameof(TitleBarViewModel.WindowTitle)));
        DockPanel.SetDock(title, Dock.Left);
        panel.Children.Add(title);

        var project = new TextBlock { Margin = new Thickness(8, 4, 8, 4), VerticalAlignment = VerticalAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis };
        project.SetBinding(TextBlock.TextProperty, new Binding(nameof(TitleBarViewModel.OpenProject)));
        var red = new DataTrigger { Binding = new Binding(nameof(TitleBarViewModel.IsProjectRed)), Value = true };
        red.Setters.Add(new Setter(TextBlock.ForegroundProperty, Brushes.Red));
        project.Style = new Style(typeof(TextBlock)) { Triggers = { red } };
        panel.Children.Add(project);

        panel.MouseLeftButtonDown += (_, e) =>
        {
            if (DataContext is TitleBarViewModel model)
            {
                // Double-click maximises only while the maximise button is shown, so a closeOnly
                // window cannot be resized this way. Any other press, including the first click of
                // a double-click, starts a drag.
                if (e.ClickCount == 2 && model.MaximizeButtonVisibility == Visibility.Visible)
                    model.Maximize();
                else
                    model.DragMove();
            }
        };
        Content = panel;
    }

    /// <summary>
    /// The model is fetched from DataContext on each click rather than captured here, so a
    /// DataContext set after construction still works.
    /// </summary>
    private Button Button(string text, string visibilityPath, Action<TitleBarViewModel> click)
    {
        // Not focusable, so clicking a caption button does not take keyboard focus from the
        // window's content.
        var button = new Button { Content = text, Width = 32, Margin = new Thickness(1), Focusable = false };
        // The path is a string and must stay equal to the model's visibility property name for the
        // binding to find it.
        button.SetBinding(VisibilityProperty, new Binding(visibilityPath));
        button.Click += (_, _) =>
        {
            if (DataContext is TitleBarViewModel model)
                click(model);
        };
        DockPanel.SetDock(button, Dock.Right);
        return button;
    }
}

/// <summary>The view Caliburn finds for a <see cref="TitleBarViewModel"/>.</summary>
public class TitleBarView : TitleBar
{
}
