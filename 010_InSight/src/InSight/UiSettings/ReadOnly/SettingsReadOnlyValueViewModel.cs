/*
 * Holds a named value of any type for a read-only settings row, along with a format, a unit, a
 * description and a tooltip, and derives an automation id from the name.
 */
using Caliburn.Micro;
using InSight.Utilities;

namespace InSight.UiSettings.ReadOnly
{
    internal class SettingsReadOnlyValueViewModel<T> : SettingsItemBase<SettingsReadOnlyValueView>
    {
        T _value;
        string _format = "";
        string _unit = "";

        public SettingsReadOnlyValueViewModel(string name, T value, string format = null)
        {
            SettingsName = name;
            _value = value;
            // A format that is not supplied arrives as null and replaces the empty-string
            // initializer.
            _format = format;
        }

        public string SettingsName { get; }

        public T Value
        {
            get
            {
                return _value;
            }
            set
            {
                Set(ref _value, value);
                // A change is also raised under the name "SettingsValue", so bindings to that name
                // refresh along with Value.
                NotifyOfPropertyChange("SettingsValue");
            }
        }

        public string Description { get; set; }
        public string TooltipText { get; set; }

        public string Unit
        {
            get { return _unit; }
            set
            {
                // The unit is stored already wrapped, so setting "mm" makes the getter return
                // "[mm]".
                _unit = "[" + value + "]";
                NotifyOfPropertyChange(() => Unit);
            }
        }

        /// <summary>
        /// Spaces and dots are removed and "Id" is appended, so "Max. Speed" becomes "MaxSpeedId".
        /// </summary>
        public string AutomationId { get { return SettingsName.Replace(" ", "").Replace(".", "") + "Id"; } }
    }
}
