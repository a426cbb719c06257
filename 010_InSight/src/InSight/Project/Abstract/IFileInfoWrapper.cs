/*
 * Abstracts a file whose copy operations return success as a bool, with the copied file and a
 * message as out values.
 */
namespace InSight.Project.Abstract;

public interface IFileInfoWrapper
{
    string FullName { get; }
    bool Exists { get; }
    bool CopyTo(string destFileName, bool overwrite, out IFileInfoWrapper fileInfo, out string message);
    bool CopyTo(string destFileName, out IFileInfoWrapper fileInfo, out string message);
}
