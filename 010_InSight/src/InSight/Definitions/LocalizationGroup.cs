namespace InSight.Definitions;

/// <summary>
/// Group names passed to Strings.Lookup. Changing a value changes which resource strings are found.
/// </summary>
internal static class LocalizationGroup
{
    // Strings within generic resource
    public const string Generic = "Generic";

    // Strings contained in message boxes
    public const string MessageTitle = "Message.Title";
    public const string MessageMessage = "Message.Message";

    public const string MenuName = "Menu.Name";

    // Strings contained in the status bar
    public const string StatusBar = nameof(StatusBar);

    // Strings in the Camera Control window
    public const string Camera = nameof(Camera);
}
