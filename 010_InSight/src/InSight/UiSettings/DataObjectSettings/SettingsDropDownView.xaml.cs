/*
 * Code-behind of the drop-down settings row view; it only loads its XAML.
 */
using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings;

public partial class SettingsDropDownView : UserControl
{
  public SettingsDropDownView()
  {
    InitializeComponent();
  }
}
