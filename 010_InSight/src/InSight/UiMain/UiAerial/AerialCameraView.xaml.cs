using System.Windows.Controls;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// Interaction logic for AerialCameraView.xaml
    /// </summary>
    public partial class AerialCameraView : UserControl
    {
        /// <summary>
        /// Caliburn.Micro binds the x:Name elements PropertyModel, ImageModel and OnTest by
        /// convention.
        /// </summary>
        public AerialCameraView()
        {
            InitializeComponent();
        }
    }
}
