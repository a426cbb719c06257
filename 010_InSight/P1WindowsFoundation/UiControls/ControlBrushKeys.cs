namespace P1WindowsFoundation.UiControls;

/// <summary>Resource keys of the brushes the controls share; the application's resources give their values.</summary>
public static class ControlBrushKeys
{
    /// <summary>The background of a settings component (spelled as the views use it).</summary>
    public static readonly ComponentResourceKey SetttingsComponentBrushKey = new(typeof(ControlBrushKeys), "SettingsComponentBrush");
}
