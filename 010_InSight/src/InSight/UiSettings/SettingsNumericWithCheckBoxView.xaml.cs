/*
 * Code-behind for the numeric setting with a checkbox, which only loads its XAML.
 */
using InSight.UiSettings.DataObjectSettings;

namespace InSight.UiSettings;

public partial class SettingsNumericWithCheckBoxView
{
    public SettingsNumericWithCheckBoxView()
    {
        InitializeComponent();
    }
}
