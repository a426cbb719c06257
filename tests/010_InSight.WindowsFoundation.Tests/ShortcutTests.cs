/*
 * Covers the keyboard shortcut table and shortcut text. Entries are grouped under a name; a lookup
 * needs the key and the exact modifier set, and removing a group drops all its entries. Compose
 * builds the shown text with modifiers in a fixed order.
 */
using P1WindowsFoundation.KeyboardManager;
using Xunit;

namespace P1WindowsFoundation.Tests;

public class ShortcutTests
{
    // Values of WPF's Key and ModifierKeys.
    private const int KeyP = 59, KeyA = 44, KeyEscape = 13;
    /// <summary>
    /// Modifier values are bit flags, so Control | Shift is 6 and matches neither a Control-only
    /// entry nor a Shift-only one.
    /// </summary>
    private const int None = 0, Control = 2, Shift = 4;

    private static ShortcutEntry Entry(int key, int modifiers, string help, Action action = null) =>
        new() { KeyCode = key, ModifierCode = modifiers, HelpText = help, Action = action };

    [Fact]
    public void FindsTheShortcutOfAKeyWithItsModifiers()
    {
        var ran = "";
        var table = new ShortcutTable<ShortcutEntry>();
        table.Add("File", new[] { Entry(KeyP, Control, "Process", () => ran = "process"), Entry(KeyA, None, "About", () => ran = "about") });

        table.Find(KeyP, Control).Action();

        Assert.Equal("process", ran);
        Assert.Null(table.Find(KeyP, None));
        // Lookup needs the exact modifier set: extra Shift on top of Control finds nothing.
        Assert.Null(table.Find(KeyP, Control | Shift));
    }

    [Fact]
    public void RemovingAGroupRemovesAllItsShortcuts()
    {
        var table = new ShortcutTable<ShortcutEntry>();
        table.Add("Image", new[] { Entry(KeyA, None, "Advanced") });
        table.Add("Thumbnails", new[] { Entry(KeyEscape, None, "Back") });

        Assert.True(table.Remove("Image"));

        Assert.Null(table.Find(KeyA, None));
        Assert.NotNull(table.Find(KeyEscape, None));
        // Remove returns true only when the group existed; a second removal returns false.
        Assert.False(table.Remove("Image"));
    }

    [Fact]
    public void TheSameShortcutIsKeptOnceWhateverItsAction()
    {
        var table = new ShortcutTable<ShortcutEntry>();
        table.Add("View", new[] { Entry(KeyA, None, "All", () => { }) });
        table.Add("View", new[] { Entry(KeyA, None, "All", () => { }), Entry(KeyA, Shift, "All", () => { }) });

        // The repeated A entry has a different delegate but is kept once, while Shift+A is a
        // separate shortcut, giving 2.
        Assert.Equal(2, table.ToDictionary()["View"].Count);
    }

    [Theory]
    [InlineData("P", "Control", "Ctrl+P")]
    [InlineData("D1", "Shift, Control", "Ctrl+Shift+1")]
    [InlineData("Escape", "None", "Esc")]
    [InlineData("None", "Alt", "Alt")]
    public void ShortcutTextPutsModifiersFirstInAFixedOrder(string key, string modifiers, string expected) =>
        Assert.Equal(expected, ShortcutText.Compose(key, modifiers));
}
