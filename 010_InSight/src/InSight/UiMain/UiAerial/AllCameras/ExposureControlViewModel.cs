using System.Windows;
using System.Windows.Controls;

using Caliburn.Micro;

using InSight.UiMain.UiCamera;

using P1.CameraSdk;

namespace InSight.UiMain.UiAerial.AllCameras
{
    using Camera = P1.CameraSdk.Camera;
    /// <summary>
    /// Camera property row for the exposure panel; ValueToText also raises IsVisible so visibility
    /// is re-read on every value change.
    /// </summary>
    internal class ExposureControlViewModel : UiCamera.Properties.PropertyListViewModel
    {
        public ExposureControlViewModel(Camera camera, uint propertyId, string name = null)
            : base(null, null, camera, propertyId, name, null)
        {

        }
        /// <summary>
        /// Each formatted value refreshes IsVisible before returning the base text unchanged.
        /// </summary>
        protected override string ValueToText(PropertyValue value)
        {
            // Update the visibility
            NotifyOfPropertyChange(() => IsVisible);

            // base.ValueToText(value) is the text we want
            return base.ValueToText(value);
        }
        /// <summary>
        /// False whenever HideIfReadonly is off; otherwise it is the inverse of IsWritable.
        /// </summary>
        public bool Hide
        {
            get
            {
                if (!HideIfReadonly)
                    return false;

                return !IsWritable;
            }
        }
        public bool HideIfReadonly { get; set; }

        public bool HideLabelAndValue { get; set; }
    }



}
