/*
 * Code-behind for the camera view control. Its constructor only loads the layout defined in XAML
 * through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using InSight.Project;
using InSight.Camera;
using P1Infrastructure.Logging;

namespace InSight.UiMain.UiCamera
{
    /// <summary>
    /// Interaction logic for CameraView.xaml
    /// </summary>
    public partial class CameraView : UserControl
    {
        public CameraView()
        {
            InitializeComponent();
        }
    }

}
