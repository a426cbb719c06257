using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera
{
    /// <summary>
    /// Interaction logic for OpenCameraView.xaml
    /// </summary>
    public partial class OpenCameraView : UserControl
    {
        public OpenCameraView()
        {
            InitializeComponent();
        }
    }
}
