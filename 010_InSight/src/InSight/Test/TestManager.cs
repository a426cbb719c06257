/*
 * Runs the program's import and processing flows from code instead of from the UI. It gathers .iiq
 * files under a folder into the current project and runs the process manager on that project. It
 * can also replay a memory-card insertion from paths given on the command line. Each flow reads
 * the current project from the project manager at the moment it runs. The command-line flow adds
 * the source images to the project first, then copies the files with the file helper. Last, it
 * processes the project with a recipe copy that carries the argument overrides.
 */
using InSight.Definitions;
using InSight.Process;
using InSight.Project;
using InSight.Project.Abstract;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.Utils;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using P1.ImageSdk;
using InSight.Import;
using InSight.EventGroups;

namespace InSight.Test
{
    /// <summary>
    /// Holds the services passed to the constructor; in the code shown they are only assigned there
    /// and read by the flows below.
    /// </summary>
    class TestManager
    {
        ProjectManager _projectManager;
        ProcessManager _processManager;
        IFileHelper _fileHelper;
        private readonly ILogicalDriveCardHelper _logicalDriveHelper;
        UiConfigurationEventGroup _uiConfigurationEventGroup;
        ProgramArguments _commandLineArguments;
        public TestManager(ProjectManager projectManager,
                           ProcessManager processManager,
                           IFileHelper fileHelper,
                           ILogicalDriveCardHelper logicalDriveHelper,
                           UiConfigurationEventGroup uiConfigurationEventGroup,
                           ProgramArguments commandLineArguments)
        {
            _projectManager = projectManager;
            _processManager = processManager;
            _fileHelper = fileHelper;
            _logicalDriveHelper = logicalDriveHelper;
            _uiConfigurationEventGroup = uiConfigurationEventGroup;
            _commandLineArguments = commandLineArguments;
        }

        /// <summary>
        /// For testing purposes
        /// </summary>
        public void RecreateProjectFromDb()
        {
            _projectManager.CurrentProject.AddImagesFromDb();
        }


        /// <summary>
        /// Returns false when the folder does not exist, when there is no current project, when no
        /// .iiq file is found, or when anything throws. Otherwise it returns the result of
        /// TryAddImages.
        /// </summary>
        public async Task<bool> AddImagesToProjectFromFolder(string folder)
        {
            try
            {
                if (!Directory.Exists(folder))
                    return false;
                ProjectData project = _projectManager.CurrentProject;
                if (project == null)
                {
                    Logger.LogDebug("No project found");
                    return false;
                }
                List<string> files = new List<string>();
                // The iterator is lazy, so it is drained into a list first; that lets an empty
                // tree skip TryAddImages and leave added false.
                foreach (string file in EnumerateIiqFilesSafe(folder))
                {
                    files.Add(file);
                }
                bool added = false;
                if (files.Count > 0)
                {
                    added = await project.TryAddImages(files, true);
                }
                return added;
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Error during test: Exception: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Walks the tree depth-first with an explicit stack instead of recursion. A directory that
        /// cannot be read is skipped rather than ending the walk, which a single GetFiles call with
        /// AllDirectories would not allow. File order follows the stack and is not sorted.
        /// </summary>
        static IEnumerable<string> EnumerateIiqFilesSafe(string rootFolder)
        {
            Stack<string> directoriesToScan = new Stack<string>();
            directoriesToScan.Push(rootFolder);

            while (directoriesToScan.Count > 0)
            {
                string currentDirectory = directoriesToScan.Pop();

                string[] filesInDirectory;
                // If a directory's files cannot be listed, the continue also skips listing its
                // subdirectories, so its whole subtree is left out.
                try
                {
                    filesInDirectory = Directory.GetFiles(
                        currentDirectory,
                        "*.iiq",
                        SearchOption.TopDirectoryOnly);
                }
                catch (UnauthorizedAccessException)
                {
                    continue;
                }
                catch (DirectoryNotFoundException)
                {
                    continue;
                }
                catch (IOException)
                {
                    continue;
                }

                foreach (string file in filesInDirectory)
                {
                    // Files of a directory are handed to the caller before its subdirectories are
                    // listed.
                    yield return file;
                }

                string[] subDirectories;
                // When this listing fails, the directory's own files have already been yielded;
                // only its subtree is lost.
                try
                {
                    subDirectories = Directory.GetDirectories(currentDirectory);
                }
                catch (UnauthorizedAccessException)
                {
                    continue;
                }
                catch (DirectoryNotFoundException)
                {
                    continue;
                }
                catch (IOException)
                {
                    continue;
                }

                // Pushed subdirectories are popped in reverse order, so the last one returned by
                // GetDirectories is scanned next.
                foreach (string subDirectory in subDirectories)
                {
                    directoriesToScan.Push(subDirectory);
                }
            }
        }
        /// <summary>
        /// Uses the selected process recipe as it is, without the command-line overrides. True only
        /// means ProcessAsync finished without throwing; any exception, including one from getting
        /// the recipe, is logged as a warning and gives false.
        /// </summary>
        public async Task<bool> ProcessProject()
        {
            try
            {
                ProjectData project = _projectManager.CurrentProject;
                if (project == null)
                {
                    Logger.LogDebug("No project found");
                    return false;
                }
                ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
                await _processManager.ProcessAsync(project, processRecipe);
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Error during test: Exception: " + ex.Message);
                return false;
            }
            return true;
        }


        /// <summary>
        ///  For testing purposes, mimicinks UI, simulatesion can be done without hardware by setting -sourceRootDirectory with help of command line on top of this test function
        /// </summary>
        public async Task<bool> AutomaticallyProcessImagesFromArguments(ProgramArguments commandLineArguments)
        {
            // Without -sourceRootDirectory nothing is added, copied or processed.
            if (!commandLineArguments.CheckCommandLineArgument("-sourceRootDirectory"))
                return false;
            string sourceRootDirectoryString = commandLineArguments.GetNamedParameter("-sourceRootDirectory");
            // Images are added to the project before any file copy, so a false here stops the flow
            // before a recipe is read.
            bool added = await AddImagesToProjectFromFolder(sourceRootDirectoryString);
            if (!added)
                return false;

            ProjectData currentProject = _projectManager.CurrentProject;
            if (currentProject == null)
            {
                Logger.LogDebug("No project found");
                return false;
            }
            ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
            // Overrides go onto the DeepCopy result, not onto the recipe returned by the
            // selection.
            ProcessRecipe processRecipeDeepCopy = processRecipe.DeepCopy(null);
            ApplyCommandLineArguments(commandLineArguments, processRecipeDeepCopy);
            DirectoryInfoWrapper sourceDirWrapper = new DirectoryInfoWrapper(sourceRootDirectoryString);
            // Built after the overrides are applied, so -destinationRootDirectory also decides
            // where the files are copied.
            DirectoryInfoWrapper destinationDirWrapper = new DirectoryInfoWrapper(processRecipeDeepCopy.DestinationRootDirectory);

            List<FileData> importedFiles = new List<FileData>();

            // A false result ends the flow before processing.
            if (!_fileHelper.ImportFiles(sourceDirWrapper, destinationDirWrapper, false, importedFiles, out string errmsg, "*.IIQ", true))
            {
               return false;
            }

            // The project already holds the source images; it is processed with the recipe copy
            // that carries the command line overrides.
            return await ProcessProjectAsync(currentProject, processRecipeDeepCopy);
            
           
        }
        /// <summary>
        /// Unlike the command-line flow, each failed check is shown in a popup before false is
        /// returned. The checks run in order: the argument is present, a current project exists,
        /// and an import recipe matches the selection.
        /// </summary>
        public async Task<bool> SimulateInsertMemoryCard(ProgramArguments commandLineArguments)
        {
            if (!commandLineArguments.CheckCommandLineArgument("-memoryCardRootDirectory"))
            {
                string msg = Strings.Lookup("Message.Message", "-memoryCardRootDirectory not specified in command line arguments. Specify -memoryCardRootDirectory followed by the desired value.");
                await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Memory Card Simulation"), msg, null, true);
                return false;
            }
            string memoryCardRootDirectoryString = commandLineArguments.GetNamedParameter("-memoryCardRootDirectory");
            ProjectData project = _projectManager.CurrentProject;
            if (project == null)
            {
                await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), Strings.Lookup("Message.Message", "No project found."), null, true);
                return false;
            }
            // Picks the import recipe whose name matches the selection. If none matches, nothing
            // is imported.
            var importRecipe = _uiConfigurationEventGroup.ImportRecipes.Data.ToList().FirstOrDefault(r =>
              r.Name == _uiConfigurationEventGroup.SelectedImportRecipe.Data);
            if (importRecipe == null)
            {
                await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), Strings.Lookup("Message.Message", "No import recipe selected."), null, true);
                return false;
            }
            // The card root from the argument stands in for the inserted drive's root directory.
            return await HandleUsbDiskInserted(project, importRecipe, commandLineArguments, memoryCardRootDirectoryString);

        }
        /// <summary>
        /// Runs the card session in order: reads the auto-import flag and checks the recipe
        /// destination. It counts the files not yet in the destination and asks, unless auto-import
        /// is set. Then it imports, reports the outcome, adds the successful files to the project
        /// and offers processing. Returns true only when processing was chosen and completed.
        /// </summary>
        private async Task<bool> HandleUsbDiskInserted(ProjectData project, ImportRecipe importRecipe, ProgramArguments commandLineArguments, string memoryCardRootDirectoryString)
        {
            string errmsg = null;
            bool autoImportOnInsertedMemoryCard = false;
            if (
                commandLineArguments.TryGetNamedParameter("-autoImportOnMemoryCard", out string autoImportOnInsertedMemoryCardString)
                )
            {
                // A missing or unparsable value leaves the flag false, so the user is asked. For
                // example, "True" skips the prompt, while "yes" fails to parse and prompts.
                bool.TryParse(autoImportOnInsertedMemoryCardString, out autoImportOnInsertedMemoryCard);
            }

            if (string.IsNullOrEmpty(importRecipe.DestinationRootDirectory))
            {
                string recipeMsg = Strings.Lookup("Message.Message", "DestinationRootDirectory not specified on the selected copy recipe (" + importRecipe.Name + "). Please specify this value and try again.");
                await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), recipeMsg, null, true);
                return false;
            }

            DirectoryInfoWrapper sourceDirectory = new DirectoryInfoWrapper(memoryCardRootDirectoryString);
            DirectoryInfoWrapper destinationDirectory = new DirectoryInfoWrapper(importRecipe.DestinationRootDirectory);

            // The list found here only feeds the file count in the prompt below.
            if (!_fileHelper.GetFilesNotInDestination(sourceDirectory, destinationDirectory, out var files, out errmsg, "*.IIQ", true))
            {
                return false;
            }

            List<FileData> importedFiles = new List<FileData>();


            bool importFiles = false;
            if (autoImportOnInsertedMemoryCard)
            {
                importFiles = true;
            }
            else
            {
                // The yes callback sets importFiles and the no callback clears it; the answer
                // decides whether the import runs.
                await UiMessageBox.PopupMessage.ShowYesNo(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), Strings.Lookup("Message.Message", $"New drive inserted: {memoryCardRootDirectoryString}{Environment.NewLine}It contains {files.Count()} IIQ files. Would you like to import these files using the selected import recipe?"),
                    () =>
                    { importFiles = true; },
                    () => { importFiles = false; },
                    null, true);

            }
            if (!importFiles)
                return false;

            // The outcome is read from the statuses placed in importedFiles rather than from this
            // call's return value.
            _fileHelper.ImportFiles(sourceDirectory, destinationDirectory, false, importedFiles, out errmsg, "*.IIQ", true);

            if (importedFiles == null)
            {
                await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), Strings.Lookup("Message.Message", "No files were imported."), null, true);
                return false;
            }

            // A file whose status is neither ImportCompleted nor ImportFailed falls into neither
            // list, so the two counts need not add up to importedFiles.Count.
            var successfullyImported = importedFiles
                .Where(file => file.Status == FileStatus.ImportCompleted)
                .ToList();

            var notSuccessfullyImported = importedFiles
                .Where(file => file.Status == FileStatus.ImportFailed)
                .ToList();

            // With two failures this gives "2 files failed during import:" and then one "source =>
            // destination" line per file. With none it is empty and leaves a blank line in the
            // message.
            string failedImportedMessage = notSuccessfullyImported.Any()
                ? $"{notSuccessfullyImported.Count} files failed during import:{Environment.NewLine}{string.Join(Environment.NewLine, notSuccessfullyImported.Select(file => file.SourcePath + " => " + file.DestinationPath))}"
                : string.Empty;

            string successfulImportedStatusMessage = Strings.Lookup(
                "Message.Message",
                $"{successfullyImported.Count} files were successfully imported to {importRecipe.DestinationRootDirectory}." +
                $"{Environment.NewLine}{failedImportedMessage}" +
                $"{Environment.NewLine} The successful ones will now be added to the current project.");
            await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), successfulImportedStatusMessage, null, true);
            // Destination paths are added, so the project refers to the copied files and not to
            // the card.
            bool added = await project.TryAddImages(successfullyImported.Select(file => file.DestinationPath).ToList(), true);
            if(!added)
            {
                await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Copy Image Files"), Strings.Lookup("Message.Message", "Failed to add images to current project."), null, true);
                return false;
            }

            // Shown once the images are in the project, closing the simulated card session before
            // the processing prompt.
            await UiMessageBox.PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Card Monitor"), Strings.Lookup("Message.Message", "Drive removed: " + memoryCardRootDirectoryString), null, true);

            // Stays false when the user answers no, so declining processing returns false even
            // though the import succeeded.
            bool projectCreatedAndProcessed = false;
            string msg = Strings.Lookup("Message.Message", $"{successfullyImported.Count} files were added to the project. Would you like to process these files using the selected process recipe?");
            await UiMessageBox.PopupMessage.ShowYesNo(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "Process IIQ Files"), msg, async () =>
            {
                // Get the process recipe
                ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();

                // Process the project
                projectCreatedAndProcessed = await ProcessProjectAsync(project, processRecipe);
            }, null, null, true);
            return projectCreatedAndProcessed;
        }
        /// <summary>
        /// Every override is optional, and a value that does not parse leaves the recipe's own
        /// setting. For example, an -outputFileType that names no FileType member keeps the current
        /// OutputFileType. Enum.TryParse with this overload is case-sensitive.
        /// </summary>
        private void ApplyCommandLineArguments(ProgramArguments commandLineArguments, ProcessRecipe processRecipeDeepCopy)
        {
            if (commandLineArguments.TryGetNamedParameter("-destinationRootDirectory", out string outputDirectory))
            {
                // Taken as given; the path is not checked for existence here.
                processRecipeDeepCopy.DestinationRootDirectory = outputDirectory;
            }
            if (commandLineArguments.TryGetNamedParameter("-outputFileType", out string outputFileTypeString))
            {
                if (Enum.TryParse(outputFileTypeString, out ProcessRecipe.FileType outputFileType))
                {
                    processRecipeDeepCopy.OutputFileType = outputFileType;
                }
            }
            if (commandLineArguments.TryGetNamedParameter("-overwriteExistingOutputFiles", out string overwriteExistingOutputFilesString))
            {
                if (bool.TryParse(overwriteExistingOutputFilesString, out bool overwriteExistingFiles) && overwriteExistingFiles)
                {
                    // Only a value of true turns on Overwrite; false leaves the recipe's mode.
                    processRecipeDeepCopy.OverwriteMode = ProcessRecipe.OverwriteModeType.Overwrite;
                }
            }
            // Checked after the overwrite flag, so when both are true Skip wins.
            if (commandLineArguments.TryGetNamedParameter("-skipExistingOutputFiles", out string skipExistingOutputFilesString))
            {
                if (bool.TryParse(skipExistingOutputFilesString, out bool skipExistingFiles) && skipExistingFiles)
                {
                    processRecipeDeepCopy.OverwriteMode = ProcessRecipe.OverwriteModeType.Skip;
                }
            }
            if (commandLineArguments.TryGetNamedParameter("-placeOutputFilesWithSourceFiles", out string placeOutputFilesWithSourceFilesString))
            {
                // Unlike the overwrite flags, both true and false are applied.
                if (bool.TryParse(placeOutputFilesWithSourceFilesString, out bool placeOutputFilesWithSourceFiles))
                {
                    processRecipeDeepCopy.PlaceOutputFilesWithSourceFiles = placeOutputFilesWithSourceFiles;
                }
            }
        }

        /// <summary>
        /// Same handling as ProcessProject, but the project and recipe come from the caller. An
        /// exception is logged as a warning and gives false.
        /// </summary>
        private async Task<bool> ProcessProjectAsync(ProjectData project, ProcessRecipe processRecipe)
        {
            try
            {

                await _processManager.ProcessAsync(project, processRecipe);

            }
            catch (Exception ex)
            {
                Logger.LogWarning("Error during test: Exception: " + ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one ConvertConfig with fixed values; each setter is applied to the same instance
        /// in sequence.
        /// </summary>
        private ConvertConfig CreateConvertConfig()
        {
            var convertConfig = new ConvertConfig();
            // Scaling setting
            convertConfig.SetOutputScale(0.10);
            // Apply dehazing
            convertConfig.SetAerialDehazing(0.8f, 2, 1.0f);
            // Apply clarity
            convertConfig.SetClarity(1, 0.50f);
            // Apply Sharpen tool
            convertConfig.SetSharpening(
                sharpenAmount: 1.2f,
                edgeSensitivity: 2.0f,
                blurWidth: 1.0f,
                noiseReduction: 0.0f
            );
            return convertConfig;
        }
    }
}
