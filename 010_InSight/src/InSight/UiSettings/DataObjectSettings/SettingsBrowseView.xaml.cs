/*
 * Code-behind for the browse setting view; it only loads the XAML.
 */
using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings;

public partial class SettingsBrowseView : UserControl
{
  public SettingsBrowseView()
  {
    InitializeComponent();
  }
}
