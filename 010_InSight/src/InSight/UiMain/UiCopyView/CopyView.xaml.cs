using System.Windows.Controls;

namespace InSight.UiMain.UiCopyView
{
  /// <summary>
  /// Interaction logic for CopyView.xaml
  /// </summary>
  public partial class CopyView : UserControl
  {
    /// <summary>
    /// Holds the copy screen's controls; members bind by x:Name.
    /// </summary>
    public CopyView()
    {
      InitializeComponent();
    }
  }
}
