/*
 * Code-behind for the property browser control; it only loads the XAML layout.
 */
using System.Windows.Controls;

using InSight.UiMain.UiCamera;

namespace InSight.UiMain.UiCamera
{
    public partial class PropertyBrowserView : UserControl
    {
        public PropertyBrowserView()
        {
            InitializeComponent();
        }
    }
}
