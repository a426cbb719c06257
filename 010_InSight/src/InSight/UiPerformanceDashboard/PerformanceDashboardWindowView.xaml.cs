/*
 * Code-behind for the dashboard window; the constructor only loads the XAML-defined content
 * through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiPerformanceDashboard;

/// <summary>
/// Interaction logic for PerformanceDashboardWindowView.xaml
/// </summary>
public partial class PerformanceDashboardWindowView : Window
{
    public PerformanceDashboardWindowView()
    {
        InitializeComponent();
    }
}
