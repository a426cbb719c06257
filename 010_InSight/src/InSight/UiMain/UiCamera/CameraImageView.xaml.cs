using System.Windows.Controls;

namespace InSight.UiMain.UiCamera
{
    /// <summary>
    /// Interaction logic for CameraImageView.xaml
    /// </summary>
    public partial class CameraImageView : UserControl
    {
        /// <summary>
        /// Caliburn.Micro binds the named controls in the XAML to view model members of the same
        /// names.
        /// </summary>
        public CameraImageView()
        {
            InitializeComponent();
        }
    }
}
