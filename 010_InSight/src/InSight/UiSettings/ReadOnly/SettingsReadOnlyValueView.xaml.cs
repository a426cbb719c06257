/*
 * Code-behind for the read-only setting control, which only loads its XAML layout.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiSettings.ReadOnly
{
    public partial class SettingsReadOnlyValueView : UserControl
    {
        public SettingsReadOnlyValueView()
        {
            InitializeComponent();
        }
    }
}
