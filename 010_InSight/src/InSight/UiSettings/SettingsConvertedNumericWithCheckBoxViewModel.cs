/*
 * Adds a checkbox to the converted numeric setting and stores its state in a boolean data event.
 * The event is subscribed with the inherited DataEventHandler, so a change to it reaches
 * DataEventSignalled, which raises IsChecked before the base refresh runs.
 */
using P1Infrastructure.DataObjects;
using P1Infrastructure.DataEvents;


namespace InSight.UiSettings {
    
    internal class SettingsConvertedNumericWithCheckBoxViewModel<TP, TU> : InSight.UiSettings.DataObjectSettings.SettingsConvertedNumericViewModel<TP, TU>
        where TU : struct {
        private DataEvent<bool> _isCheckedEvent;
        
        public SettingsConvertedNumericWithCheckBoxViewModel(INumericDataObject<TU> dataObject, DataEvent<bool> IsCheckedEvent, InSight.UiSettings.DataObjectSettings.ValueConverter<TP, TU> converter) : 
                base(dataObject, converter) {
            _isCheckedEvent = IsCheckedEvent;
            // Subscribing with the base handler sends checkbox signals down the same path as value
            // signals.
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
                // The write goes only to the event, and the IsChecked notification in this class
                // is raised only when the event signals back.
                _isCheckedEvent.Data = value;
            }
        }

        /// <summary>
        /// "Rate 1" yields "Rate1Id" for the value and "Rate1IdCheckBox" for the checkbox.
        /// </summary>
        public override string AutomationId { get { return SettingsName.Replace(" ", "").Replace(".", "") + "Id"; } }
        public string AutomationIdCheckBox { get { return SettingsName.Replace(" ", "").Replace(".", "") + "IdCheckBox"; } }
    }

}
