/*
 * Adds a checkbox to the plain numeric setting and stores its state in a boolean data event.
 * Subscribing with the inherited DataEventHandler sends that event's signals to
 * DataEventSignalled, which raises IsChecked before the base refresh.
 */
using P1Infrastructure.DataObjects;
using P1Infrastructure.DataEvents;


namespace InSight.UiSettings {
    
    internal class SettingsNumericWithCheckBoxViewModel<T> : InSight.UiSettings.DataObjectSettings.SettingsNumericViewModel<T> {
        private DataEvent<bool> _isCheckedEvent;
        
        public SettingsNumericWithCheckBoxViewModel(INumericDataObject<T> dataObject, DataEvent<bool> IsCheckedEvent) : 
                base(dataObject) { 
            _isCheckedEvent = IsCheckedEvent;
            // The checkbox event shares the handler that value signals use, so both arrive at the
            // same override.
            _isCheckedEvent.Subscribe(DataEventHandler);
        }

        protected override void DataEventSignalled() {
            NotifyOfPropertyChange("IsChecked");
            base.DataEventSignalled();
        }
        
        public bool IsChecked {
            get {
                return _isCheckedEvent.Data;
            }
            set {
                // Setting IsChecked writes only to the event, and the UI refresh comes from
                // DataEventSignalled once the event signals.
                _isCheckedEvent.Data = value;
            }
        }

        /// <summary>
        /// For "Gain 2" this yields "Gain2Id", and the checkbox id is "Gain2IdCheckBox".
        /// </summary>
        public override string AutomationId { get { return SettingsName.Replace(" ", "").Replace(".", "") + "Id"; } }
        public string AutomationIdCheckBox { get { return SettingsName.Replace(" ", "").Replace(".", "") + "IdCheckBox"; } }
    }
}
