namespace InSight.UiMain.UiCamera.Properties;

/// <summary>
/// How a text box treats input that fails its accept check.
/// </summary>
internal enum TextBoxValidationAction
{
    Color,    // Show red text color if not accepted
    Reject,   // Ignore input if not accepted
    Any,      // Ignore accept criteria
    LostFocus, // Check the range when the box loses focus
}
