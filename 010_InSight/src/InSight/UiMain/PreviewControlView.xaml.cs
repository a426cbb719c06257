/*
 * Code-behind for the preview control view, which only loads its XAML-defined components.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain
{
    /// <summary>
    /// Interaction logic for PreviewControlView.xaml
    /// </summary>
    public partial class PreviewControlView : UserControl
    {
        public PreviewControlView()
        {
            InitializeComponent();
        }
    }
}
