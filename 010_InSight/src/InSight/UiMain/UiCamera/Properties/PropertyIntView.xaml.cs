/*
 * Code-behind for the integer property view; it only loads the XAML content.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera.Properties;

public partial class PropertyIntView : UserControl
{
    public PropertyIntView()
    {
        this.InitializeComponent();
    }
}
