using System.Reflection;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;

namespace P1WindowsFoundation.Window;

/// <summary>A view model that owns top-level menus.</summary>
public interface IMenuViewModel
{
}

/// <summary>
/// One top-level menu of the main window: action items (run a method) and option items (toggle a
/// bool property of the view model), each with an optional shortcut. The shortcuts are kept in
/// <see cref="DynamicMenuKeys"/>; on a <see cref="UiWindow"/> they are also its local shortcuts,
/// otherwise the keyboard manager's global ones when one is given.
/// </summary>
public class Menu
{
    private object _viewModel;
    private readonly IPreviewKeyboardHandler _keyboardHandler;
    private bool _isVisible = true;

    public Menu(string name, object viewModel, IPreviewKeyboardHandler keyboardHandler = null)
    {
        Name = name;
        _viewModel = viewModel;
        _keyboardHandler = keyboardHandler;
        MenuItem = new MenuItem { Header = name };
    }

    public string Name { get; }

    /// <summary>The model whose properties the option entries toggle; entries added later use the new one.</summary>
    public object ViewModel
    {
        get => _viewModel;
        set => _viewModel = value;
    }

    /// <summary>The WPF menu item that holds the entries.</summary>
    public MenuItem MenuItem { get; }

    /// <summary>The shortcuts of the entries, under the menu's name.</summary>
    public Dictionary<string, List<KeyList>> DynamicMenuKeys { get; } = new();

    public bool IsVisible
    {
        get => _isVisible;
        set
        {
            _isVisible = value;
            MenuItem.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        }
    }

    public MenuItem AddActionMenu(string title, Action action, Key key = Key.None, ModifierKeys modifierKeys = ModifierKeys.None,
        string toolTip = "", ImageSource icon = null)
    {
        var item = NewItem(title, key, modifierKeys, toolTip, icon);
        item.Click += (_, _) => action?.Invoke();
        MenuItem.Items.Add(item);
        AddKey(key, modifierKeys, title, () =>
        {
            if (item.IsEnabled)
                action?.Invoke();
        });
        return item;
    }

    public MenuItem AddOptionMenu(string title, string propertyName, string toolTip) =>
        AddOptionMenu(title, propertyName, Key.None, ModifierKeys.None, toolTip);

    public MenuItem AddOptionMenu(string title, string propertyName, Key key = Key.None, ModifierKeys modifierKeys = ModifierKeys.None, string toolTip = "")
    {
        var model = _viewModel;
        var item = NewItem(title, key, modifierKeys, toolTip, null);
        item.IsCheckable = true;
        item.SetBinding(MenuItem.IsCheckedProperty, new Binding(propertyName) { Source = model, Mode = BindingMode.TwoWay });
        MenuItem.Items.Add(item);
        AddKey(key, modifierKeys, title, () =>
        {
            var property = model?.GetType().GetProperty(propertyName, BindingFlags.Public | BindingFlags.Instance);
            if (item.IsEnabled && property != null && property.CanWrite && property.PropertyType == typeof(bool))
                property.SetValue(model, !(bool)property.GetValue(model));
        });
        return item;
    }

    public Separator AddMenuSeparator()
    {
        var separator = new Separator();
        MenuItem.Items.Add(separator);
        return separator;
    }

    /// <summary>Removes every entry and its shortcut.</summary>
    public void Clear()
    {
        MenuItem.Items.Clear();
        DynamicMenuKeys.Clear();
        if (_viewModel is UiWindow window)
            window.RemoveLocalShortcut(Name);
        else
            _keyboardHandler?.RemoveGlobalShortcut(Name);
    }

    private static MenuItem NewItem(string title, Key key, ModifierKeys modifierKeys, string toolTip, ImageSource icon)
    {
        var item = new MenuItem { Header = title };
        if (key != Key.None)
            item.InputGestureText = new KeyboardUtils().ConvertKeysToString(key, modifierKeys);
        if (!string.IsNullOrEmpty(toolTip))
            item.ToolTip = toolTip;
        if (icon != null)
            item.Icon = new Image { Source = icon, Width = 16, Height = 16 };
        return item;
    }

    private void AddKey(Key key, ModifierKeys modifierKeys, string helpText, Action action)
    {
        if (key == Key.None)
            return;
        var entry = new KeyList { Key = key, ModifierKeys = modifierKeys, HelpText = helpText, Action = action };
        if (!DynamicMenuKeys.TryGetValue(Name, out var keys))
            DynamicMenuKeys[Name] = keys = new List<KeyList>();
        keys.Add(entry);
        if (_viewModel is UiWindow window)
            window.AddLocalShortcut(Name, new List<KeyList> { entry });
        else if (_keyboardHandler != null)
            _keyboardHandler.AddGlobalShortcut(Name + ": " + helpText, key, action, helpText, modifierKeys);
    }
}
