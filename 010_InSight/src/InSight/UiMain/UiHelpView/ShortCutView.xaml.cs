/*
 * Code-behind that loads the XAML layout of the shortcut list view.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiHelpView
{
    public partial class ShortCutView : UserControl
    {
        public ShortCutView()
        {
            InitializeComponent();
        }
    }
}
