using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings;

public partial class SettingsNumericView : UserControl
{
  /// <summary>
  /// View for the numeric setting; its controls bind by name.
  /// </summary>
  public SettingsNumericView()
  {
    InitializeComponent();
  }
}
