/*
 * Code-behind for the control that SettingsGroupViewModel names as its view type, which only loads
 * its XAML.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using InSight.UiSettings.DataObjectSettings;
using P1Infrastructure.Logging;

namespace InSight.UiSettings
{
    /// <summary>
    /// Interaction logic for SettingsGroupView.xaml
    /// </summary>
    public partial class SettingsGroupView : UserControl
    {
        public SettingsGroupView()
        {
            InitializeComponent();
        }
    }
}
