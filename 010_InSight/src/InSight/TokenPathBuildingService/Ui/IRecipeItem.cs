/*
 * Describes a recipe with a name, a destination root, separate builders for file names and folder
 * names, a destination path example and an Update method.
 */
namespace InSight.TokenPathBuildingService.Ui;

interface IRecipeItem
{
    string Name { get; set; }
    FileNameBuildingViewModel FileNameBuildingViewModel { get; }
    FileNameBuildingViewModel FolderNameBuildingViewModel { get; }
    string DestinationRootDirectory { get; set; }
    string DestinationPathExample { get; }
    void Update();
}
