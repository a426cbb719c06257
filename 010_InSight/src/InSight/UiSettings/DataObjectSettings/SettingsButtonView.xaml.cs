using System.Windows;
using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings
{
  /// <summary>
  /// Interaction logic for SettingsButtonView.xaml
  /// </summary>
  public partial class SettingsButtonView : UserControl
  {
    /// <summary>
    /// InitializeComponent is not called here, so the named Label from the XAML is not created by
    /// this constructor.
    /// </summary>
    public SettingsButtonView()
    {
    }
  }
}
