using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace P1WindowsFoundation.KeyboardManager;

/// <summary>A shortcut with WPF's key and modifier types.</summary>
public class KeyList : ShortcutEntry
{
    public Key Key
    {
        get => (Key)KeyCode;
        set => KeyCode = (int)value;
    }

    public ModifierKeys ModifierKeys
    {
        get => (ModifierKeys)ModifierCode;
        set => ModifierCode = (int)value;
    }
}

public class KeyboardUtils
{
    /// <summary>The shortcut as text, e.g. "Ctrl+P".</summary>
    public string ConvertKeysToString(Key key, ModifierKeys modifierKeys) =>
        ShortcutText.Compose(key.ToString(), modifierKeys.ToString());

    /// <summary>Whether a key event comes from a control that takes typed text.</summary>
    public static bool IsTextInput(object source) =>
        source is TextBoxBase or PasswordBox || source is ComboBox { IsEditable: true };
}

/// <summary>A receiver of the key events the keyboard manager sees.</summary>
public interface IKeyboardHandler
{
    void OnKeyDown(KeyEventArgs args);

    void OnKeyUp(KeyEventArgs args);
}

/// <summary>The program-wide shortcuts, seen before the focused control gets the key.</summary>
public interface IPreviewKeyboardHandler
{
    void AddGlobalShortcut(string name, Key key, Action action, string helpText, ModifierKeys modifierKeys = ModifierKeys.None);

    void RemoveGlobalShortcut(string name);

    Dictionary<string, List<KeyList>> GetGlobalKeys();

    /// <summary>Runs the global shortcut of a key press; true when one ran.</summary>
    bool HandlePreviewKeyDown(KeyEventArgs args);

    void HandleKeyUp(KeyEventArgs args);
}

/// <summary>
/// Holds the global shortcuts and the clients that watch every key; the windows hand it the key
/// presses their own shortcuts don't take.
/// </summary>
public class GlobalKeyboardManager : IPreviewKeyboardHandler
{
    private readonly ShortcutTable<KeyList> _global = new();
    private readonly List<IKeyboardHandler> _clients = new();

    /// <summary>While false, no global shortcut runs (clients still see the keys).</summary>
    public bool IsEnabled { get; set; } = true;

    public void AddClient(IKeyboardHandler client)
    {
        if (client != null && !_clients.Contains(client))
            _clients.Add(client);
    }

    public void RemoveClient(IKeyboardHandler client) => _clients.Remove(client);

    public void AddGlobalShortcut(string name, Key key, Action action, string helpText, ModifierKeys modifierKeys = ModifierKeys.None)
    {
        _global.Remove(name);
        _global.Add(name, new[] { new KeyList { Key = key, ModifierKeys = modifierKeys, Action = action, HelpText = helpText ?? "", IsGlobal = true } });
    }

    public void RemoveGlobalShortcut(string name) => _global.Remove(name);

    public Dictionary<string, List<KeyList>> GetGlobalKeys() => _global.ToDictionary();

    public bool HandlePreviewKeyDown(KeyEventArgs args)
    {
        foreach (var client in _clients.ToList())
            client.OnKeyDown(args);
        if (!IsEnabled || args.Handled)
            return false;
        var key = args.Key == Key.System ? args.SystemKey : args.Key;
        var entry = _global.Find((int)key, (int)Keyboard.Modifiers);
        if (entry?.Action == null)
            return false;
        entry.Action();
        args.Handled = true;
        return true;
    }

    public void HandleKeyUp(KeyEventArgs args)
    {
        foreach (var client in _clients.ToList())
            client.OnKeyUp(args);
    }
}

/// <summary>An entry of an image's context menu: its title, shortcut text and the action message it sends.</summary>
public class ContextMenuShortcutObject
{
    public string Title { get; set; }

    public string Key { get; set; }

    /// <summary>A Caliburn message, e.g. "[Event Click] = [Action MarkGood()]".</summary>
    public string Action { get; set; }
}
