/*
 * Code-behind that only loads the dashboard view's XAML layout.
 */
using System.Windows.Controls;

namespace InSight.UiPerformanceDashboard
{
  public partial class PerformanceDashboardView : UserControl
  {
    public PerformanceDashboardView()
    {
      InitializeComponent();
    }
  }
}
