// Shortcut data and lookup, free of WPF types (key and modifier codes are the integer values of
// System.Windows.Input.Key and ModifierKeys), so a plain net10.0 project can compile and test it.
namespace P1WindowsFoundation.KeyboardManager;

/// <summary>One shortcut: a key with modifiers, the action it runs and its help text.</summary>
public class ShortcutEntry
{
    public int KeyCode { get; set; }

    public int ModifierCode { get; set; }

    public string HelpText { get; set; } = "";

    public bool IsGlobal { get; set; }

    public Action Action { get; set; }

    public bool Matches(int keyCode, int modifierCode) => KeyCode == keyCode && ModifierCode == modifierCode;

    /// <summary>Two entries are the same shortcut when key, modifiers, help text and scope agree; the action is not compared.</summary>
    public override bool Equals(object obj) =>
        obj is ShortcutEntry other && other.KeyCode == KeyCode && other.ModifierCode == ModifierCode
        && other.IsGlobal == IsGlobal && string.Equals(other.HelpText, HelpText, StringComparison.Ordinal);

    public override int GetHashCode() => HashCode.Combine(KeyCode, ModifierCode, IsGlobal, HelpText);
}

/// <summary>
/// Shortcuts in named groups. A group is replaced or removed as a whole; lookup goes through the
/// groups in the order they were first added, and the last added entry of a group wins inside it.
/// </summary>
public class ShortcutTable<TEntry> where TEntry : ShortcutEntry
{
    private readonly List<KeyValuePair<string, List<TEntry>>> _groups = new();
    private readonly object _lock = new();

    /// <summary>Adds entries to a group (created when new), leaving out entries equal to one already there.</summary>
    public void Add(string group, IEnumerable<TEntry> entries)
    {
        group ??= "";
        lock (_lock)
        {
            var list = Find(group);
            if (list == null)
            {
                list = new List<TEntry>();
                _groups.Add(new KeyValuePair<string, List<TEntry>>(group, list));
            }
            foreach (var entry in entries)
            {
                if (entry != null && !list.Contains(entry))
                    list.Add(entry);
            }
        }
    }

    /// <summary>Removes a whole group; false when there was none.</summary>
    public bool Remove(string group)
    {
        group ??= "";
        lock (_lock)
            return _groups.RemoveAll(g => g.Key == group) > 0;
    }

    /// <summary>The entry bound to a key and modifiers, or null.</summary>
    public TEntry Find(int keyCode, int modifierCode)
    {
        lock (_lock)
        {
            foreach (var group in _groups)
            {
                for (var i = group.Value.Count - 1; i >= 0; i--)
                {
                    if (group.Value[i].Matches(keyCode, modifierCode))
                        return group.Value[i];
                }
            }
        }
        return null;
    }

    /// <summary>A copy of the groups and their entries.</summary>
    public Dictionary<string, List<TEntry>> ToDictionary()
    {
        lock (_lock)
            return _groups.ToDictionary(g => g.Key, g => g.Value.ToList());
    }

    private List<TEntry> Find(string group) => _groups.FirstOrDefault(g => g.Key == group).Value;
}

/// <summary>Text of a shortcut as shown in menus and help, e.g. "Ctrl+Shift+P".</summary>
public static class ShortcutText
{
    /// <summary>
    /// Builds the text from the names of the modifier flags (as Enum.ToString gives them, e.g.
    /// "Control, Shift") and the key name (e.g. "D1", "OemPlus", "Escape").
    /// </summary>
    public static string Compose(string keyName, string modifierNames)
    {
        var parts = new List<string>();
        foreach (var name in (modifierNames ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
        {
            switch (name)
            {
                case "None": break;
                case "Control": parts.Add("Ctrl"); break;
                case "Windows": parts.Add("Win"); break;
                default: parts.Add(name); break;
            }
        }
        // Fixed order whatever the flag order.
        var order = new[] { "Ctrl", "Shift", "Alt", "Win" };
        parts = parts.OrderBy(p => Array.IndexOf(order, p) is var i && i < 0 ? order.Length : i).ToList();
        var key = KeyName(keyName);
        if (!string.IsNullOrEmpty(key))
            parts.Add(key);
        return string.Join("+", parts);
    }

    /// <summary>The readable name of a key.</summary>
    public static string KeyName(string keyName)
    {
        if (string.IsNullOrEmpty(keyName) || keyName == "None")
            return "";
        if (keyName.Length == 2 && keyName[0] == 'D' && char.IsDigit(keyName[1]))
            return keyName.Substring(1);
        if (keyName.StartsWith("NumPad", StringComparison.Ordinal) && keyName.Length == 7)
            return "Num " + keyName.Substring(6);
        return keyName switch
        {
            "Escape" => "Esc",
            "Return" or "Enter" => "Enter",
            "Back" => "Backspace",
            "Delete" => "Del",
            "Next" or "PageDown" => "PgDn",
            "Prior" or "PageUp" => "PgUp",
            "OemPlus" or "Add" => "+",
            "OemMinus" or "Subtract" => "-",
            "OemPeriod" => ".",
            "OemComma" => ",",
            "Multiply" => "*",
            "Divide" => "/",
            _ => keyName,
        };
    }
}
