/*
 * Code-behind for the boolean setting view; it only loads the XAML.
 */
using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings;

public partial class SettingsBoolView : UserControl
{
  public SettingsBoolView()
  {
    InitializeComponent();
  }
}
