/*
 * Code-behind for the touch-layout exposure control; the constructor only builds the XAML-defined
 * content through InitializeComponent and adds no logic.
 */
using System.Windows;
using System.Windows.Controls;

using Caliburn.Micro;

using InSight.UiMain.UiCamera;

using P1.CameraSdk;

namespace InSight.UiMain.UiAerial.AllCameras.Touch
{
    /// <summary>
    /// Interaction logic for ExposureControlView.xaml
    /// </summary>
    public partial class ExposureControlView : System.Windows.Controls.UserControl
    {
        public ExposureControlView()
        {
            InitializeComponent();
        }
    }


}
