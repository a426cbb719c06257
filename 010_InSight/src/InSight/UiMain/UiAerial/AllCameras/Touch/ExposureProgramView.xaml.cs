/*
 * Code-behind for the touch-layout exposure program control; construction only loads the
 * XAML-defined content through InitializeComponent, and its behaviour comes from the bound view
 * model.
 */
using Caliburn.Micro;

using InSight.UiMain.UiCamera;

using P1.CameraSdk;
using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using P1Infrastructure.Utils;

using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiAerial.AllCameras.Touch
{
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

}
