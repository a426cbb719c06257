/*
 * Imports IIQ image files into the current project. HandleImportFromDirectory checks three things
 * in turn: that a project is open, that the source folder exists, and that the selected import
 * recipe names a destination root. It then asks the file helper for the files to import. A memory
 * card also needs the user's yes, unless the recipe's AutoImportOnMemoryCardInsert is set. After
 * the copy, only entries whose status is ImportCompleted are handed to the project's TryAddImages,
 * by destination path. Each refusal shows a popup and returns false. HandleImportFromFiles copies
 * nothing and adds only those of the given paths that exist.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using InSight.Definitions;
using InSight.EventGroups;
using InSight.Project.Abstract;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;

namespace InSight.Project;

/// <summary>
/// Brings images from a folder, a memory card or single files into the current project: a
/// folder or card is copied with the selected import recipe (a card only after the user agrees,
/// unless the recipe imports inserted cards on its own), then the copies are added; single files
/// are added where they are.
/// </summary>
internal class LogicalDriveCardHelper : ILogicalDriveCardHelper
{
    private readonly ProjectManager _projectManager;
    private readonly IFileHelper _fileHelper;
    private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;

    public LogicalDriveCardHelper(ProjectManager projectManager, IFileHelper fileHelper, UiConfigurationEventGroup uiConfigurationEventGroup)
    {
        _projectManager = projectManager;
        _fileHelper = fileHelper;
        _uiConfigurationEventGroup = uiConfigurationEventGroup;
    }

    public async Task<bool> HandleImportFromDirectory(string sourceRootDirectoryString, bool isMemoryCard)
    {
        string title = Strings.Lookup("Message.Title", "Copy Image Files");
        // The project is read once, so the images are added to this instance even if the current
        // project changes while a popup is awaited.
        ProjectData project = _projectManager.CurrentProject;
        if (project == null)
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, title, Strings.Lookup("Message.Message", "No project found."), null, true);
            return false;
        }
        if (!Directory.Exists(sourceRootDirectoryString))
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, title, Strings.Lookup("Message.Message", "Source path not found: " + sourceRootDirectoryString + "."), null, true);
            return false;
        }

        // The recipe is found by matching its name to SelectedImportRecipe. With no recipe list,
        // or no recipe of that name, importRecipe is null and the check below refuses the import
        // just as for an empty destination root.
        var importRecipe = _uiConfigurationEventGroup.ImportRecipes.Data?
            .FirstOrDefault(r => r.Name == _uiConfigurationEventGroup.SelectedImportRecipe.Data);
        if (string.IsNullOrEmpty(importRecipe?.DestinationRootDirectory))
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, title, Strings.Lookup("Message.Message", "DestinationRootDirectory not specified on the selected copy recipe. Please specify this value and try again."), null, true);
            return false;
        }

        var sourceDirectory = new DirectoryInfoWrapper(sourceRootDirectoryString);
        var destinationDirectory = new DirectoryInfoWrapper(importRecipe.DestinationRootDirectory);
        // Only the count of files is used below, for the empty check and the prompt text. The copy
        // itself is made by ImportFiles from the same two folders and pattern, not from this list.
        if (!_fileHelper.GetFilesNotInDestination(sourceDirectory, destinationDirectory, out var files, out string message, "*.IIQ", true))
        {
            Logger.LogWarning("Import from " + sourceRootDirectoryString + " failed: " + message);
            await PopupMessage.Show(MessageNumber.NoMessageNumber, title, Strings.Lookup("Message.Message", message), null, true);
            return false;
        }
        if (files.Length == 0)
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, title, Strings.Lookup("Message.Message", "No files were imported."), null, true);
            return false;
        }

        if (isMemoryCard && !importRecipe.AutoImportOnMemoryCardInsert)
        {
            // importFiles starts false, so the card is imported only if the yes callback has run
            // by the time the ShowYesNo task completes.
            bool importFiles = false;
            await PopupMessage.ShowYesNo(MessageNumber.NoMessageNumber, title,
                Strings.Lookup("Message.Message", $"New drive inserted: {sourceRootDirectoryString}{Environment.NewLine}It contains {files.Length} IIQ files. Would you like to import these files using the selected import recipe?"),
                () => { importFiles = true; }, () => { importFiles = false; });
            if (!importFiles)
                return false;
        }

        var importedFiles = new List<FileData>();
        // The outcome is judged from the statuses of the FileData entries added to importedFiles.
        // For example, 5 entries with 3 ImportCompleted and 2 ImportFailed add the 3 destination
        // paths and log a warning for 2.
        _fileHelper.ImportFiles(sourceDirectory, destinationDirectory, false, importedFiles, out message, "*.IIQ", true);
        var copied = importedFiles.Where(f => f.Status == FileStatus.ImportCompleted).Select(f => f.DestinationPath).ToList();
        int failed = importedFiles.Count(f => f.Status == FileStatus.ImportFailed);
        if (failed > 0)
            Logger.LogWarning($"{failed} files failed during import from {sourceRootDirectoryString}");
        if (copied.Count == 0)
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, title, Strings.Lookup("Message.Message", "No files were imported."), null, true);
            return false;
        }
        return await project.TryAddImages(copied, true);
    }

    public async Task<bool> HandleImportFromFiles(string[] sourceFiles)
    {
        ProjectData project = _projectManager.CurrentProject;
        if (project == null || sourceFiles == null)
            return false;
        // Paths that do not exist are dropped without a popup. No project, no array or no existing
        // path returns false, unlike the directory import, which always tells the user.
        var existing = sourceFiles.Where(File.Exists).ToList();
        if (existing.Count == 0)
            return false;
        return await project.TryAddImages(existing, true);
    }

    public async Task<bool> HandleMemoryCardRemoved(string memoryCardRootDirectoryString)
    {
        Logger.LogInformation("Drive removed: " + memoryCardRootDirectoryString);
        // Always returns true; the removal is only logged and shown, and the project is not
        // touched.
        await PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Card Monitor"), Strings.Lookup("Message.Message", "Drive removed: " + memoryCardRootDirectoryString), null, true);
        return true;
    }
}
