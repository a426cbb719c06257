namespace InSight.TokenPathBuildingService.Ui;

/// <summary>
/// Interaction logic for FileNameBuildingView.xaml
/// </summary>
public partial class FileNameBuildingView
{
	public FileNameBuildingView()
	{
		InitializeComponent();
	}
}
