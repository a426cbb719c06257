using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera
{
    /// <summary>
    /// Interaction logic for CameraProxyView.xaml
    /// </summary>
    public partial class CameraProxyView
    {
        /// <summary>
        /// Controls named in the XAML are bound by Caliburn.Micro to members of the same names on
        /// the view model.
        /// </summary>
        public CameraProxyView()
        {
            InitializeComponent();
        }
    }
}
