using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;

using P1Infrastructure.Logging;

namespace InSight.Project;

/// <seealso cref=" Abstract.IFileInfoWrapper" />
internal class FileInfoWrapper : Abstract.IFileInfoWrapper
{
    /// <summary>
    /// Wraps a FileInfo so copies go through IFileInfoWrapper and report failure as false plus a
    /// message.
    /// </summary>
    private readonly FileInfo _fileInfo;

    public FileInfoWrapper(string path)
    {
        _fileInfo = new FileInfo(path);
    }

    public FileInfoWrapper(FileInfo file)
    {
        _fileInfo = file;
    }

    /// <summary> Gets a string representing the file's full path. </summary>
    /// <returns>A string representing the file's full path.</returns>
    public string FullName => _fileInfo.FullName;

    /// <summary>
    /// Copies an existing file to a new file, disallowing the overwriting of an existing file.
    /// </summary>
    /// <param name="destFileName">The name of the new file to copy to.</param>
    /// <param name="fileInfo">The return ref type.</param>
    /// <param name="message">If an error the message.</param>
    /// <returns>True if success, else false.</returns>
    public bool CopyTo(string destFileName, out Abstract.IFileInfoWrapper fileInfo, out string message)
    {
        try
        {
            message = string.Empty;
            // This overload never overwrites: FileInfo.CopyTo throws if the destination exists,
            // which ends here as a false return.
            FileInfo info = _fileInfo.CopyTo(destFileName);
            fileInfo = new FileInfoWrapper(info);
            return true;
        }
        catch (Exception ex)
        {
            // The message names the source path, not destFileName.
            message = "Failed copying files to the specified path: " + FullName + ".";
            fileInfo = null;
            Logger.LogWarning($"[{DateTime.Now}]: Failed FileInfoWrapper.CopyTo: {message} Exception: {ex.Message}");
            return false;
        }
    }

    /// <summary>
    /// Gets a value indicating whether a file exists.
    /// </summary>
    /// <value><see langword="true" /> if the file exists; otherwise, <see langword="false" />.</value>
    public bool Exists => _fileInfo.Exists;

    /// <summary>
    /// Same as the other CopyTo but lets the caller allow overwriting; every failure still leaves
    /// fileInfo null.
    /// </summary>
    public bool CopyTo(string destFileName, bool overwrite, out Abstract.IFileInfoWrapper fileInfo, out string message)
    {
        try
        {
            message = string.Empty;
            FileInfo info = _fileInfo.CopyTo(destFileName, overwrite);
            fileInfo = new FileInfoWrapper(info);
            return true;
        }
        catch (Exception ex)
        {
            message = "Failed copying files to the specified path: " + FullName + ".";
            fileInfo = null;
            Logger.LogWarning($"[{DateTime.Now}]: Failed FileInfoWrapper.CopyTo: {message} Exception: {ex.Message}");
        }

        return false;
    }
}
