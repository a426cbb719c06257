/*
 * Code-behind for a WPF user control that only loads its XAML layout.
 */
using System.Windows.Controls;

using InSight.UiMain.UiCamera.Properties;

namespace InSight.UiMain.UiCamera.Properties
{
    public partial class PropertyBoolView : UserControl
    {
        /// <summary>
        /// Builds the visual tree declared in the XAML and hooks up named elements.
        /// </summary>
        public PropertyBoolView()
        {
            InitializeComponent();
        }
    }
}
