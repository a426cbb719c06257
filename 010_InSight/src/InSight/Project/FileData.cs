/*
 * Holds one copy job's source and destination paths with its status and error text, and renders
 * them as a one-line description of the copy.
 */
namespace InSight.Project;

public class FileData
{
    public string SourcePath { get; set; }

    public string DestinationPath { get; set; }

    public FileStatus Status { get; set; }

    public string ErrorMessage { get; set; }

    public FileData(string sourcePath, string destinationPath)
    {
        SourcePath = sourcePath;
        DestinationPath = destinationPath;
    }

    public override string ToString()
    {
        return $"Copying file from {SourcePath} to {DestinationPath}: {Status}";
    }
}
