using System.Windows.Controls;

namespace InSight.UiMain.UiTestView
{
    /// <summary>
    /// Interaction logic for TestView.xaml
    /// </summary>
    public partial class TestView : UserControl
    {
        /// <summary>
        /// Button names follow Caliburn.Micro conventions, so clicks go to the view model methods
        /// with the same names.
        /// </summary>
        public TestView()
        {
            InitializeComponent();
        }
    }
}
