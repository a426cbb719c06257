/*
 * Code-behind for the levels page that only loads its XAML layout.
 */
namespace InSight.UiAdjustmentTools;

public partial class LevelsView
{
	public LevelsView()
	{
		InitializeComponent();
	}
}
