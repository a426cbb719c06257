/*
 * Code-behind for the process control view, which only loads its XAML-defined components.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain
{
    /// <summary>
    /// Interaction logic for ProcessControlView.xaml
    /// </summary>
    public partial class ProcessControlView : UserControl
    {
        public ProcessControlView()
        {
            InitializeComponent();
        }
    }
}
