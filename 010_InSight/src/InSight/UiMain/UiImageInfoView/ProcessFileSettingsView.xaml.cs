/*
 * Provides the code-behind for the process file settings control, which only loads its XAML
 * layout.
 */
using System.Windows.Controls;
using InSight.Process;

namespace InSight.UiMain.UiImageInfoView
{
	public partial class ProcessFileSettingsView : UserControl
    {
        public ProcessFileSettingsView()
        {
            InitializeComponent();
        }
    }
}
