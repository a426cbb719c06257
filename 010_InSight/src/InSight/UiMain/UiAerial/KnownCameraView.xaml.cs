using System.Windows.Controls;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// Interaction logic for KnownCameraView.xaml
    /// </summary>
    public partial class KnownCameraView : UserControl
    {
        /// <summary>
        /// Layout is defined in the XAML. Binding to the view model is done by Caliburn.Micro
        /// naming conventions.
        /// </summary>
        public KnownCameraView()
        {
            InitializeComponent();
        }
    }
}
