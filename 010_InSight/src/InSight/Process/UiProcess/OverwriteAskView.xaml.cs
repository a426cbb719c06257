/*
 * Code-behind for the overwrite question view; its constructor only loads the XAML markup through
 * InitializeComponent.
 */
using System.Windows.Controls;
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1WindowsFoundation.UiMessageBox;

namespace InSight.Process.UiProcess
{
  /// <summary>
  /// Interaction logic for OverwriteAskView.xaml
  /// </summary>
  public partial class OverwriteAskView : UserControl
  {

    public OverwriteAskView()
    {
      InitializeComponent();
    }
  }
}
