/*
 * Main window code-behind: loads its XAML markup and otherwise defers to the base window.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain
{
    public partial class MainView
    {
        public MainView()
        {
            InitializeComponent();
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
        }
    }
}
