/*
 * Code-behind for the help view, which only loads its XAML-defined layout when constructed.
 */
using System.Windows;
using System.Windows.Controls;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain.UiHelpView
{
    public partial class HelpView : UserControl
    {
        public HelpView()
        {
            InitializeComponent();
        }
    }
}
