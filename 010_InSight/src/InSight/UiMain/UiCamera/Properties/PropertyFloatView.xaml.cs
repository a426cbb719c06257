/*
 * Code-behind for the float property editor control; it only loads the XAML layout.
 */
using System.Windows.Controls;

using InSight.UiMain.UiCamera.Properties;

namespace InSight.UiMain.UiCamera.Properties
{
    public partial class PropertyFloatView : UserControl
    {
        public PropertyFloatView()
        {
            InitializeComponent();
        }
    }
}
