using System.Windows;
using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings
{
  /// <summary>
  /// Interaction logic for SettingsStringView.xaml
  /// </summary>
  public partial class SettingsStringView : UserControl
  {
    /// <summary>
    /// Builds the controls declared in SettingsStringView.xaml; the named Label and TextBox exist
    /// only after this call.
    /// </summary>
    public SettingsStringView()
    {
      this.InitializeComponent();
    }
  }
}
