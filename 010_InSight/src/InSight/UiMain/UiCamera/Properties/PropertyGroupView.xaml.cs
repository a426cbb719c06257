/*
 * Code-behind for the property group view; it only loads the XAML content.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera.Properties;

public partial class PropertyGroupView : UserControl
{
    public PropertyGroupView()
    {
        this.InitializeComponent();
    }
}
