/*
 * Code-behind for the camera lane view; its only job is to load the XAML markup in the
 * constructor.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiAerial.AllCameras
{
    /// <summary>
    /// Interaction logic for CameraLaneView.xaml
    /// </summary>
    public partial class CameraLaneView : UserControl
    {
        public CameraLaneView()
        {
            InitializeComponent();
        }
    }
}
