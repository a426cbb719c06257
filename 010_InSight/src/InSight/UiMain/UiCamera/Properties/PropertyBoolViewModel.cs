/*
 * Editor view model for an on/off camera property, exposing it as a bool for a checkbox-style
 * binding. Text entry accepts only "0" or "1". The bool setter writes the new value through the
 * base class, but only while the property specification is valid.
 */
using Caliburn.Micro;
using P1.CameraSdk;
using P1Infrastructure.Localization;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain.UiCamera.Properties
{
    using Camera = P1.CameraSdk.Camera;
    internal class PropertyBoolViewModel : PropertyViewModel
    {
        public PropertyBoolViewModel(IPreviewKeyboardHandler keyboardHandler, IWindowManager windowManager, Camera camera, uint propertyId, string? name = null)
        : base(keyboardHandler, windowManager, camera, propertyId, name, true)
        {
        }

        /// <summary>
        /// Only the exact strings "0" and "1" map to a value. Anything else, such as "true", " 1"
        /// or "2", returns null.
        /// </summary>
        protected override PropertyValue? TextToValue(string text)
        {
            if (text == "0") return new PropertyValue(PropertyType.Bool) { IntValue = 0 };
            if (text == "1") return new PropertyValue(PropertyType.Bool) { IntValue = 1 };
            // anything else is unsupported
            return null;
        }

        /// <summary>
        /// Falls back to a placeholder message when ToString yields null.
        /// </summary>
        protected override string ValueToText(PropertyValue value) => value.ToString() ?? "** No property information **";

        /// <summary>
        /// Raises a change for PropertyBoolValue so bound controls re-read it whenever the base
        /// class refreshes the specification.
        /// </summary>
        protected override void SpecificationIsUpdated(bool isSpecificationValid)
        {
            NotifyOfPropertyChange(() => PropertyBoolValue);
        }

        public bool PropertyBoolValue
        {
            // Reads false when no specification is loaded. Otherwise any nonzero IntValue reads
            // true, so a stored 5 shows as checked.
            get => (_propertySpecification?.Value.IntValue ?? 0) != 0;
            set
            {
                // Writes made while the specification is invalid are ignored and not logged.
                if (_isSpecificationValid)
                {
                    PropertyValue propertyValue = new PropertyValue(PropertyType.Bool);
                    propertyValue = value;

                    WriteProperty(propertyValue, true);
                    P1Infrastructure.Logging.Logger.LogInformation($"Value changed to {value}");
                }
            }
        }
    }
}
