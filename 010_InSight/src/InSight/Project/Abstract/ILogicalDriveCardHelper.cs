/*
 * Declares asynchronous import from a directory or a file list, and handling of a removed memory
 * card, each yielding a bool.
 */
namespace InSight.Project.Abstract;

public interface ILogicalDriveCardHelper
{
    Task<bool> HandleImportFromDirectory(string sourceRootDirectoryString, bool isMemoryCard);
    Task<bool> HandleImportFromFiles(string[] sourceFiles);
    Task<bool> HandleMemoryCardRemoved(string memoryCardRootDirectoryString);
}
