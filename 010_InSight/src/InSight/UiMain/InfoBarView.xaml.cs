using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain;
/// <summary>
/// Interaction logic for InfoBarView.xaml
/// </summary>
public partial class InfoBarView : UserControl
{
    /// <summary>
    /// Loads the control defined in the matching XAML file.
    /// </summary>
    public InfoBarView()
    {
        InitializeComponent();
    }
}
