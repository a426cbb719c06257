/*
 * Code-behind for the property information window; it only loads the XAML content.
 */
using System.Windows;

namespace InSight.UiMain.UiCamera.Properties;

public partial class PropertyInfoView : Window
{
    public PropertyInfoView()
    {
        this.InitializeComponent();
    }
}
