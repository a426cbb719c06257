/*
 * Numbers the copy-view events with fixed values starting at zero.
 */
namespace InSight.UiMain.UiCopyView;

internal enum EventId
{
    kImportRecipe = 0,
    kSelectedImportRecipe = 1,
    kAutoCheckForFilesAlreadyCopied = 2,
    kAddCopiedFilesToProject = 3,
}
