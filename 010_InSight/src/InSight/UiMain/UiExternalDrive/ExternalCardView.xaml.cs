/*
 * Code-behind for the external card view; it only loads the view's XAML layout.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiExternalDrive
{
    public partial class ExternalCardView : UserControl
    {
        public ExternalCardView()
        {
            InitializeComponent();
        }
    }
}
