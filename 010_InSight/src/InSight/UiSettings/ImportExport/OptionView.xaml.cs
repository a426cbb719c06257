/*
 * Code-behind for the option row view; it only loads the XAML.
 */
using System.Windows.Controls;

namespace InSight.UiSettings.ImportExport;

public partial class OptionView : UserControl
{
  public OptionView()
  {
    InitializeComponent();
  }
}
