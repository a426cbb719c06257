namespace InSight.TokenPathBuildingService.Ui;

/// <summary>
/// Interaction logic for FileNameBuildingBlockView.xaml
/// </summary>
public partial class FileNameBuildingBlockView
{
	public FileNameBuildingBlockView()
	{
		InitializeComponent();
	}
}
