/*
 * Code-behind for the top-level settings control, which only loads its XAML layout.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using P1Infrastructure.Logging;

namespace InSight.UiSettings
{
    /// <summary>
    /// Interaction logic for SettingsView.xaml
    /// </summary>
    public partial class SettingsView : UserControl
    {
        public SettingsView()
        {
            InitializeComponent();
        }
    }
}
