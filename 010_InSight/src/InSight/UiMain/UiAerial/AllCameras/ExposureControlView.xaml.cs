/*
 * Code-behind for the exposure control view; it only loads the XAML markup.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiAerial.AllCameras
{
    /// <summary>
    /// Interaction logic for ExposureControlView.xaml
    /// </summary>
    public partial class ExposureControlView : UserControl
    {
        public ExposureControlView()
        {
            InitializeComponent();
        }
    }
}
