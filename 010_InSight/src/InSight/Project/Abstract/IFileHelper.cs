namespace InSight.Project.Abstract;

/// <summary>
/// Handles copying files in a folder, scanning and copying files, checking if files are already copied.
/// </summary>
public interface IFileHelper
{
    // returns false if there is an error getting the files or copying the files., true otherwise 
    bool GetFilesNotInDestination(IDirectoryInfoWrapper sourceDirectory, IDirectoryInfoWrapper destinationDirectory,
        out IFileInfoWrapper[] filesNotInDestination, out string message,
        string searchPattern = "*.IIQ", bool includeSubDirectories = true);

    /// <summary>
    /// Same filtering as above, but over an explicit list of source files. The defaults select
    /// *.IIQ files and include subdirectories.
    /// </summary>
    bool GetFilesNotInDestination(IFileInfoWrapper[] sourceFiles, IDirectoryInfoWrapper destinationDirectory,
        out IFileInfoWrapper[] filesNotInDestination, out string message,
        string searchPattern = "*.IIQ", bool includeSubDirectories = true);

    /// <summary>
    /// Imports one source file into the destination directory. The result is a bool with a message,
    /// and importedFiles is a caller-owned list.
    /// </summary>
    bool ImportFile(List<FileData> importedFiles, IFileInfoWrapper source, IDirectoryInfoWrapper destination,
        out string message);

    /// <summary>
    /// Imports a whole folder. It uses the same bool-plus-message convention and the *.IIQ default
    /// pattern.
    /// </summary>
    bool ImportFiles(IDirectoryInfoWrapper sourceDirectory, IDirectoryInfoWrapper destinationDirectory,
        bool overwriteExistingSourceFiles,
        List<FileData> importedFiles, out string message,
        string searchPattern = "*.IIQ", bool includeSubDirectories = true);

    /// <summary>
    /// Imports an explicit list of source files instead of a folder.
    /// </summary>
    bool ImportFiles(IFileInfoWrapper[] sourceFiles, IDirectoryInfoWrapper destinationDirectory,
        bool overwriteExistingSourceFiles, List<FileData> importedFiles, out string message,
        string searchPattern = "*.IIQ", bool includeSubDirectories = true);
}
