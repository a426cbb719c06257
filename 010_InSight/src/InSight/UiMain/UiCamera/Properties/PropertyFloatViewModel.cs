/*
 * Converts between camera double property values and text for a text-box property editor by
 * overriding the base text model's parse, format and validation hooks. Parsing and formatting both
 * use the en-US culture, so the decimal separator is a dot whatever the machine locale.
 * NumberStyles.Any also accepts thousands separators, signs and exponents.
 */
using System.Globalization;
using Caliburn.Micro;
using P1.CameraSdk;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain.UiCamera.Properties;
using Camera = P1.CameraSdk.Camera;

internal class PropertyFloatViewModel : PropertyTextViewModel
{
    #region Constructors
    /// <summary>
    /// Composite format applied to the double; with the default, 2.0 shows as "2.00" and 0.125 as
    /// "0.125".
    /// </summary>
    public string Format { get; set; } = "{0:0.00#}";

    public PropertyFloatViewModel(
        IPreviewKeyboardHandler keyboardHandler,
        IWindowManager windowManager,
        Camera camera,
        uint propertyId,
        string? name = null)
        : base(keyboardHandler, windowManager, camera, propertyId, name)
    {
    }
    #endregion

    #region Private methods
    protected override PropertyValue? TextToValue(string text)
    {
        if (double.TryParse(text, NumberStyles.Any, new CultureInfo("en-US"), out var v))
        {
            var value = new PropertyValue(PropertyType.PropDouble);
            value = (PropertyValue)v;
            return value;
        }

        return null;
    }

    protected override string ValueToText(PropertyValue value)
    {
        if (value.Type == PropertyType.PropDouble)
        {
            var v = value.FloatValue;
            return string.Format(new CultureInfo("en-US"), Format, v);
        }

        // Values of any other type show as empty text.
        return "";
    }

    public override bool IsTextBoxTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
    {
        // Only checks that the text parses; no range is enforced here.
        if (!float.TryParse(text, NumberStyles.Any, new CultureInfo("en-US"), out var v))
        {
            if (showMessage)
            {
                ShowUserMessage("Property Value:", @"Illegal float format ""{0}""", text);
            }

            return false;
        }

        return true;
    }
    #endregion
}
