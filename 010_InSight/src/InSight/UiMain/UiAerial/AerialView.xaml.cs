using System.Windows.Controls;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// Interaction logic for AerialView.xaml
    /// </summary>
    public partial class AerialView : UserControl
    {
        /// <summary>
        /// Code-behind holds no logic; bindings and actions are resolved by Caliburn.Micro against
        /// the view model.
        /// </summary>
        public AerialView()
        {
            InitializeComponent();
        }
    }
}
