/*
 * Code-behind for the settings view that only loads its XAML-defined layout.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiSettingsView
{
	public partial class SettingsView : UserControl
	{
		public SettingsView()
		{
			InitializeComponent();
		}
	}
}
