using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;

using P1Infrastructure.Logging;

namespace InSight.Project;

/// <summary>
/// Adapts a DirectoryInfo to IDirectoryInfoWrapper so folder listing can be reached through the
/// interface; every failure is reported as a false return plus message rather than an exception.
/// </summary>
internal class DirectoryInfoWrapper : Abstract.IDirectoryInfoWrapper
{
    private readonly DirectoryInfo _directoryInfo;

    public DirectoryInfoWrapper(string path)
    {
        _directoryInfo = new DirectoryInfo(path);
    }

    public DirectoryInfoWrapper(DirectoryInfo folder)
    {
        _directoryInfo = folder;
    }

    /// <summary> Gets a string representing the directory's full path. </summary>
    /// <returns>A string representing the directory's full path.</returns>
    public string FullName => _directoryInfo.FullName;

    /// <summary>Returns an array of directories that match the <paramref name="searchPattern" /> limited by the <paramref name="searchOption" />.</summary>
    /// <param name="searchPattern">The search pattern.</param>
    /// <param name="searchOption">Whether top directory or all directories should be searched.</param>
    /// <param name="folders">The found directories as a list of IDirectoryInfoWrappers.</param>
    /// <param name="message">Any error message thrown during search.</param>
    /// <returns>Returns true if succeeded, else false.</returns>
    public bool GetDirectories(string searchPattern, SearchOption searchOption, out Abstract.IDirectoryInfoWrapper[] folders, out string message)
    {
        try
        {
            message = string.Empty;
            // ToArray forces the whole enumeration inside the try, so access or path errors raised
            // while listing are caught here and not later by the caller.
            Abstract.IDirectoryInfoWrapper[] dirs = _directoryInfo.GetDirectories(searchPattern, searchOption)
                                                                  .Select(folder => new DirectoryInfoWrapper(folder)).ToArray();
            folders = dirs;
            return true;
        }
        catch (Exception ex)
        {
            // The message names only the path and pattern; the exception text goes to the log
            // alone, so callers never see it.
            message = "Failed getting files from the specified path: " + FullName + ". Search pattern: " + searchPattern + ".";
            // On failure folders is null, not empty, so callers must check the return value before
            // using it.
            folders = null;
            Logger.LogWarning($"[{DateTime.Now}]: Failed DirectoryInfoWrapper.GetDirectories: {message} Exception: {ex.Message}");
            return false;
        }
    }

    /// <summary>Returns an array of Files that match the <paramref name="searchPattern" /> limited by the <paramref name="searchOption" />.</summary>
    /// <param name="searchPattern">The search pattern.</param>
    /// <param name="searchOption">Whether top directory or all directories should be searched.</param>
    /// <param name="files">The found files as a list of IFileInfoWrappers.</param>
    /// <param name="message">Any error message thrown during search.</param>
    /// <returns>Returns true if succeeded, else false.</returns>
    public bool GetFiles(string searchPattern, SearchOption searchOption, out Abstract.IFileInfoWrapper[] files, out string message)
    {
        try
        {
            message = string.Empty;
            // Materialized inside the try for the same reason as GetDirectories: any IO failure
            // during the search turns into a false return.
            Abstract.IFileInfoWrapper[] dirFiles = _directoryInfo.GetFiles(searchPattern, searchOption)
                                                                 .Select(file => new FileInfoWrapper(file)).ToArray();
            files = dirFiles;
            return true;
        }
        catch (Exception ex)
        {
            // Same wording as GetDirectories, and again the exception detail is logged but kept
            // out of the message.
            message = "Failed getting files from the specified path: " + FullName + ". Search pattern: " + searchPattern + ".";
            files = null;
            Logger.LogWarning($"[{DateTime.Now}]: Failed DirectoryInfoWrapper.GetFiles:{message} Exception: {ex.Message}");
            return false;
        }
    }

    /// <summary>
    /// Gets a value indicating whether the directory exists.
    /// </summary>
    /// <returns><see langword="true" /> if the directory exists; otherwise, <see langword="false" />.</returns>
    public bool Exists => _directoryInfo.Exists;
}
