/*
 * Code-behind for the list property view; it only loads the XAML content.
 */
using System.Windows.Controls;

using P1Infrastructure.Logging;

namespace InSight.UiMain.UiCamera.Properties;

public partial class PropertyListView : UserControl
{
  public PropertyListView()
  {
    this.InitializeComponent();
  }
}
