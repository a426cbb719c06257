using System;
using System.IO;
using System.Linq;
using P1Infrastructure.Logging;


namespace InSight.Utilities
{
    static class FileUtility
    {
        /// <summary>
        /// Copies files from one folder to another on the host machine. This only works for installed applications for which the user will not
        /// have read/write permissions. The source folder should always be the folder from which the application is started (apart from DLLs, the folder
        /// specified with AppData/InSight/CustomData).
        /// Creating an absolute path will fail when the application was not installed in the default folder because the user may be
        /// using another drive letter.
        /// </summary>
        /// <param name="sourceFolder">Path to folder on disk. Should be relative to executable</param>
        /// <param name="destinationPath">Existing destination path</param>
        /// <param name="onlyUpdateIfNewer">If true, existing files are only overwritten when the source file is newer</param>
        /// <returns>False if the files could not be copied</returns>
        public static bool CopyApplicationFiles(string sourceFolder, string destinationPath, string searchPattern = "*.*", bool onlyUpdateIfNewer = true)
        {
            string fullSourcePath = "";

            try
            {
                // The base directory is used instead of the working directory so a relative source
                // folder resolves next to the executable wherever the application was installed.
                fullSourcePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory ?? ".", sourceFolder);
                var sourceDirInfo = new DirectoryInfo(fullSourcePath);

                var sourceFiles = sourceDirInfo.GetFiles(searchPattern).ToList(); 

                var destDirInfo = new DirectoryInfo(destinationPath);

                // Throws if the destination folder does not exist; that is caught below and
                // reported as a failed copy.
                var destFiles = destDirInfo.GetFiles(searchPattern).ToList();

                foreach (var sourceFile in sourceFiles)
                {
                    string fileName = sourceFile.Name;

                    // With onlyUpdateIfNewer false, every source file overwrites its namesake in
                    // the destination.
                    if (destFiles.Any(i => i.Name == fileName) && onlyUpdateIfNewer)
                    {
                        var destFile = destFiles.FirstOrDefault(i => i.Name == fileName);
                        if (destFile != null)
                        {
                            // A file is copied only when its source is strictly newer; equal
                            // timestamps leave the destination untouched.
                            if (sourceFile.LastWriteTimeUtc.CompareTo(destFile.LastWriteTimeUtc) > 0)
                            {
                                sourceFile.CopyTo(Path.Combine(destinationPath, fileName), true);
                            }
                        }
                    }
                    else
                    {
                        sourceFile.CopyTo(Path.Combine(destinationPath, fileName), true);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning($"Could not copy files from {fullSourcePath} to {destinationPath}. {e.Message}");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks if a folder is writable
        /// </summary>
        /// <remarks>Only checks file system permissions, not if there is space on disk</remarks>
        /// <param name="folderPath"></param>
        /// <param name="reason"></param>
        /// <returns></returns>
        public static bool IsFolderWritable(string folderPath, out string reason)
        {
            // The out value is always set, so callers can read it even when the folder is
            // writable.
            reason = string.Empty;

            if (!Directory.Exists(folderPath))
            {
                reason = "Folder does not exist";
                return false;
            }

            string? tempFilePath = null;

            try
            {
                // A random file name avoids clashing with an existing file, which CreateNew would
                // reject as an IOException.
                tempFilePath = Path.Combine(folderPath, Path.GetRandomFileName());
                // DeleteOnClose removes the probe file when the stream is disposed; the finally
                // block only covers a file left behind anyway.
                using var fs = new FileStream(tempFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose);
                return true;
            }
            catch (UnauthorizedAccessException)
            {
                reason = "Folder is not writable";
                return false;
            }
            catch (IOException)
            {
                reason = "Folder is not accessible";
                return false;
            }
            finally
            {
                if (tempFilePath != null && File.Exists(tempFilePath))
                {
                    try
                    {
                        File.Delete(tempFilePath);
                    }
                    catch { }
                }
            }
        }
    }
}
