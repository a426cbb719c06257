using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings;

public partial class SettingsConvertedNumericView : UserControl
{
  /// <summary>
  /// View for the converted-numeric setting; its controls bind by name.
  /// </summary>
  public SettingsConvertedNumericView()
  {
    InitializeComponent();
  }
}
