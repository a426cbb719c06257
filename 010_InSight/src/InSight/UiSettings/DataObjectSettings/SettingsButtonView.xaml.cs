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
    /// InitializeComponent is called here, so the named Label from the XAML is created by
    /// this constructor.
    /// </summary>
    public SettingsButtonView()
    {
      InitializeComponent();
    }
  }
}
