/*
 * Pairs a XAML view, whose constructor only loads its layout, with a view model that binds one
 * camera property list and supplies two fixed short labels. The view model passes only camera,
 * property id and optional name to its base and leaves the other base arguments null.
 */
using Caliburn.Micro;

using InSight.UiMain.UiCamera;

using P1.CameraSdk;
using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using P1Infrastructure.Utils;

using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiAerial.AllCameras
{
    using Camera = P1.CameraSdk.Camera;
    /// <summary>
    /// Interaction logic for ExposureProgramView.xaml
    /// </summary>
    public partial class ExposureProgramView : System.Windows.Controls.UserControl
    {
        public ExposureProgramView()
        {
            InitializeComponent();
        }
    }

    internal class ExposureProgramViewModel : UiCamera.Properties.PropertyListViewModel
    {
        public string IncrementName { get; } = "Aut";

        public string DecrementName { get; } = "Man";

        public ExposureProgramViewModel(Camera camera, uint propertyId, string name = null)
            : base(null, null, camera, propertyId, name, null)
        {

        }
    }
}
