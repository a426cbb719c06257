/*
 * Code-behind for a WPF settings control; the constructor only calls InitializeComponent to build
 * the control from its XAML markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiSettings
{
    /// <summary>
    /// Interaction logic for SettingsConvertedNumericWithCheckBoxView.xaml
    /// </summary>
    public partial class SettingsConvertedNumericWithCheckBoxView : UserControl
    {
        public SettingsConvertedNumericWithCheckBoxView()
        {
            InitializeComponent();
        }
    }
}
