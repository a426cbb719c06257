using InSight.Definitions;
using InSight.Project;
using InSight.Project.Abstract;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;

namespace InSight.FileSystem
{
	/// <summary>
	/// Copies image files into a project folder. Failures are shown in a popup and logged where
	/// caught, and reported through the bool result and the message.
	/// </summary>
	internal class FileHelper : IFileHelper
	{
        public bool ImportFiles(
            IDirectoryInfoWrapper sourceDirectory, 
            IDirectoryInfoWrapper destinationDirectory,
            bool overwriteExistingSourceFiles,
            List<FileData> importedFiles,
            out string message,
            string searchPattern = "*.IIQ", 
            bool includeSubDirectories = true)
        {
            message = string.Empty;
            // Replacing a null list here affects only this call; the caller never sees the files
            // added to it.
            importedFiles = importedFiles ?? new List<FileData>(); //for lists that are not the result of GetFilesNotInDestination()
            try
            {
                // Both paths come back with a trailing backslash, which the prefix swaps below
                // depend on.
                var paths = GetPaths(sourceDirectory, destinationDirectory);

                if(!paths.sourceExists)
                {
                    message = "Source path not found: " + sourceDirectory.FullName + ".";
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                    return false;
                }
                else if(!paths.destinationExists)
                {
                    message = "Destination path not found: " + destinationDirectory.FullName + ".";
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                    return false;
                }
                else
                {
                    var searchOption = includeSubDirectories ?
                     SearchOption.AllDirectories :
                     SearchOption.TopDirectoryOnly;

                    // Builds the whole subfolder tree first, so each file copy below has an
                    // existing target folder.
                    if(!sourceDirectory.GetDirectories("*", searchOption, out var sourceDirectories, out message))
                    {
                        message = "Failed retrieving source directories during file import: " + message;
                        PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                        return false;
                    }
                    else
                    {
                        foreach(var dir in sourceDirectories)
                        {
                            // Maps a source folder to its counterpart by replacing the source
                            // prefix. Example: C:\In\ to D:\Proj\ turns C:\In\Day1 into
                            // D:\Proj\Day1.
                            Directory.CreateDirectory(dir.FullName.Replace(paths.sourcePath, paths.destinationPath));
                        }

                        IFileInfoWrapper[] filesToImport;
                        if(overwriteExistingSourceFiles)
                        {
                            if(!sourceDirectory.GetFiles(searchPattern,searchOption,out filesToImport, out message))
                            {
                                message = "Failed retrieving source files during file import: " + message;
                                PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                                return false;
                            }
                        }
                        else if(!GetFilesNotInDestination(sourceDirectory, destinationDirectory, out filesToImport, out message, "*.IIQ"))
                        {
                            message = "Failed retrieving source files during file import: " + message;
                            PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                            return false;
                        }
                        foreach(var file in filesToImport)
                        {
                            // The full file path is the target; ImportFile sees that it already
                            // ends with the file name and copies to it as is.
                            IDirectoryInfoWrapper directoryToImportto = new DirectoryInfoWrapper(file.FullName.Replace(paths.sourcePath, paths.destinationPath));
                            // A failed copy is logged by ImportFile, and the loop goes on with the
                            // next file; only the last message is kept.
                            ImportFile(importedFiles, file, directoryToImportto, out message);
                        }
                    }
                }
            }
            catch(Exception e)
            {
                message = $"Failed importing files {searchPattern.Replace("*.", string.Empty)} files: {e.Message}";
                Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(ImportFiles)}: {message}");
                return false;
            }
            return true;
        }

		public bool ImportFiles(
			IFileInfoWrapper[] sourceFiles, 
            IDirectoryInfoWrapper destinationDirectory,
            bool overwriteExistingSourceFiles,
            List<FileData> importedFiles,
            out string message,
            string searchPattern = "*.IIQ",
			bool includeSubDirectories = true)
		{
			message = string.Empty;
            importedFiles = importedFiles ?? new List<FileData>(); //for lists that are not the result of GetFilesNotInDestination()
			try
            {
                // If any file is missing, the popup lists every given path, not only the missing
                // ones.
                if(sourceFiles.Where(file => !file.Exists).Select(file => file.FullName).ToList().Any())
                {
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", "Source path(s) not found: " + string.Join(",", sourceFiles.Select(file => file.FullName)) + "."), null, true);
                    return false;
                }
                else if(!destinationDirectory.Exists)
                {
                    message = "Destination path not found: " + destinationDirectory.FullName + ".";
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                    return false;
                }
                else
                {
                    IFileInfoWrapper[] filesToImport;
					if(overwriteExistingSourceFiles)
                    {
                        filesToImport = sourceFiles;
					}
                    else if(!GetFilesNotInDestination(sourceFiles, destinationDirectory, out filesToImport, out message, "*.IIQ"))
                    {
                        message = "Failed retrieving source files during file import: " + message;
                        PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                        return false;
                    }
                    foreach(var file in filesToImport)
                    {
                        // Every file lands flat in the destination folder; source subfolders are
                        // not kept here.
                        ImportFile(importedFiles, file, destinationDirectory, out message);
                    }
				}
			}
			catch(Exception e)
			{
				message = $"Failed importing files {searchPattern.Replace("*.", string.Empty)} files: {e.Message}";
				Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(ImportFiles)}: {message}");
				return false;
			}
			return true;
		}

        /// <summary>
        /// Adds an entry to importedFiles only when the copy succeeds; on failure the entry is
        /// built and marked but not added.
        /// </summary>
        public bool ImportFile(List<FileData> importedFiles, IFileInfoWrapper source, IDirectoryInfoWrapper destination, out string message)
        {
            message = string.Empty;

            if(!source.Exists)
            {
                message = "Source path not found: " + source.FullName + ".";
                PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                return false;
            }
            FileData file = new FileData(sourcePath: source.FullName, destinationPath: destination.FullName);
            file.Status = FileStatus.Importing;

            try
            {
                string filename = Path.GetFileName(source.FullName);
                // The destination may be a folder or already the full target path; the file name
                // is appended only in the first case.
                string destPath = destination.FullName.EndsWith(filename) ? 
                    destination.FullName : 
                    destination.FullName + "\\" + filename;

                // Always overwrites. Whether the copy succeeded is decided only by an exception,
                // since the result of CopyTo is not checked.
                source.CopyTo(destPath ?? "", overwrite: true, out var newFile, out message);
                file.Status = FileStatus.ImportCompleted;
                file.DestinationPath = destPath;
                importedFiles.Add(file);
            }
            catch(Exception e)
            {
                file.Status = FileStatus.ImportFailed;
                file.ErrorMessage = e.Message;
                message = $"Failed copying file {file.SourcePath} to {file.DestinationPath}: {e.Message}";
                Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(ImportFile)}: {message}");
                return false;
            }
            return true;
        }

		/// <summary>
		/// Compares files by path relative to each root, so a file counts as present only if the
		/// same relative path exists under the destination.
		/// </summary>
		public bool GetFilesNotInDestination(IDirectoryInfoWrapper sourceDirectory, IDirectoryInfoWrapper destinationDirectory,out IFileInfoWrapper[] filesNotInDestination, out string? message, 
             string searchPattern = "*.IIQ", bool includeSubDirectories = true)
        {
            message = null;
            filesNotInDestination = null;
            try
            {
                var paths = GetPaths(sourceDirectory, destinationDirectory);

                if(!paths.sourceExists)
                {
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", "Source path not found: " + sourceDirectory.FullName + "."), null, true);
                    return false;
                }
                else if(!paths.destinationExists)
                {
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", "Destination path not found: " + destinationDirectory.FullName + "."), null, true);
                    return false;
                }
                else
                {
                    var searchOption = includeSubDirectories ?
                        SearchOption.AllDirectories :
                        SearchOption.TopDirectoryOnly;

                    if(!sourceDirectory.GetFiles(searchPattern, searchOption, out var sourceFiles, out message))
                    {
                        message = "Failed retrieving source files during file import: " + message;
                        PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                        return false;
                    }
                    // Strips the source root, leaving relative paths such as Day1\a.IIQ for
                    // comparison.
                    var sourceFileList = sourceFiles.Select(file => file.FullName.Replace(paths.sourcePath, string.Empty)).ToList();

                    if(!destinationDirectory.GetFiles(searchPattern, searchOption, out var destinationFiles, out  message))
                    {
                        message = "Failed retrieving destination files during file import: " + message;
                        PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                        return false;
                    }
                    var destinationFileList = destinationFiles.Select(file => file.FullName.Replace(paths.destinationPath, string.Empty)).ToList();

                    // Except also drops duplicates; the remaining relative paths are turned back
                    // into full source paths.
                    filesNotInDestination = sourceFileList
                        .Except(destinationFileList)
                        .Select(filename => paths.sourcePath + filename)
                        .Select(path => new FileInfoWrapper(path))
                        .ToArray();
                }
            }
            catch(Exception ex)
            {
                // The exception is only logged; the method still returns true with a null file
                // list.
                Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(GetFilesNotInDestination)}: Exception during search for {searchPattern.Replace("*.", string.Empty)} files: {ex.Message}");
            }
            return true;
        }


        /// <summary>
        /// Compares by file name alone against relative destination paths, so with subfolders only
        /// files directly in the destination root can count as a match.
        /// </summary>
        public bool GetFilesNotInDestination(IFileInfoWrapper[] sourceFiles, IDirectoryInfoWrapper destinationDirectory,out IFileInfoWrapper[] filesNotInDestination, out string? message,
        string searchPattern = "*.IIQ", bool includeSubDirectories = true)
        {
            message =  null;
            filesNotInDestination = null;
            try
            {
                string destinationPath = destinationDirectory.FullName.EndsWith('\\') ? 
                    destinationDirectory.FullName : 
                    destinationDirectory.FullName + "\\";
                if(sourceFiles.Where(file => !file.Exists).Select(file => file.FullName).ToList().Any())
                {
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", "Source path(s) not found: " + string.Join(",", sourceFiles.Select(file => file.FullName)) + "."), null, true);
                    return false;
                }
                else if(!destinationDirectory.Exists)
                {
                    PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", "Destination path not found: " + destinationDirectory.FullName + "."), null, true);
                    return false;
                }
                else
                {
                    var searchOption = includeSubDirectories ?
                     SearchOption.AllDirectories :
                     SearchOption.TopDirectoryOnly;

                    if(!destinationDirectory.GetFiles(searchPattern, searchOption, out var destinationFiles, out  message))
                    {
                        message = "Failed retrieving destination files during file import: " + message;
                        PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "File import failed"), Strings.Lookup("Message.Message", message), null, true);
                        return false;
                    }
                    var destinationFileList = destinationFiles.Select(file => file.FullName.Replace(destinationPath, string.Empty)).ToList();

                    // Contains is an exact, case-sensitive string match, while Windows file names
                    // are case-insensitive.
                    filesNotInDestination = sourceFiles.Where(file => !destinationFileList.Contains(Path.GetFileName(file.FullName))).ToArray();
                }
            }
            catch(Exception ex)
            {
                Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(GetFilesNotInDestination)}: Exception during search for {searchPattern.Replace("*.", string.Empty)} files: {ex.Message}");
            }
            return true;
        }

        /// <summary>
        /// Logs which folder is missing but leaves the reaction to the caller; both paths are
        /// normalized to end in a backslash, so prefix replacement cannot match part of a longer
        /// folder name.
        /// </summary>
        internal (string sourcePath, string destinationPath, bool sourceExists, bool destinationExists) GetPaths(IDirectoryInfoWrapper sourceDirectory, IDirectoryInfoWrapper destinationDirectory)
        {
			bool sourceExists = true;
			bool destinationExists = true;
			if(!sourceDirectory.Exists)
            {
                Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(ImportFiles)}: Source directory does not exist: {sourceDirectory.FullName}");
                sourceExists = false;
			}
            if(!destinationDirectory.Exists)
            {
                Logger.LogWarning($"[{DateTime.Now}]: {nameof(FileHelper)}.{nameof(ImportFiles)}: Destination directory does not exist: {destinationDirectory.FullName}");
                destinationExists = false;
			}
            string sourcePath = sourceDirectory.FullName.EndsWith('\\') ? 
                sourceDirectory.FullName : 
                sourceDirectory.FullName + "\\";
            string destinationPath = destinationDirectory.FullName.EndsWith('\\') ? 
                destinationDirectory.FullName : 
                destinationDirectory.FullName + "\\";

            return (sourcePath, destinationPath, sourceExists, destinationExists);
        }
    }
}
