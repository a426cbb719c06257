/*
 * Abstracts a directory. Listing its subfolders or files returns success as a bool, with the
 * wrapped entries and a message as out values.
 */
using System.IO;
using System.IO.Enumeration;
using System.Management;

namespace InSight.Project.Abstract;

public interface IDirectoryInfoWrapper
{
    string FullName { get; }
    bool Exists { get; }
    bool GetDirectories(string searchPattern, SearchOption searchOption, out IDirectoryInfoWrapper[] folders,
        out string message);
    bool GetFiles(string searchPattern, SearchOption searchOption, out IFileInfoWrapper[] files,
        out string message);
}
