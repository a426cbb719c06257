using System.Windows.Controls;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// UI component to define which cameras to expect, and thus show tabs for
    /// </summary>
    public partial class ExpectedCamerasView : UserControl
    {
        /// <summary>
        /// Code-behind holds no logic; controls bind by name to ExpectedCamerasViewModel through
        /// Caliburn.Micro.
        /// </summary>
        public ExpectedCamerasView()
        {
            InitializeComponent();
        }
    }
}
