using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    ///   Various helper functions related to the System.IO namespace.
    /// </summary>
    public abstract partial class FileHelpers
    {

        const int DELETEATTEMPTS = 10;

        #region Constructors

        /// <summary>
        ///   Constructor
        /// </summary>
        protected FileHelpers() : base()
        {
        }


        #endregion




        /// <summary>
        /// Trys to Delete a file, but will retry if the file is in use by another process until:
        /// 1. There is an unexpected error (i.e. access denied)
        /// 2. DELETEATTEMPTS is exceeded
        /// 3. The file is successfully deleted
        /// 
        /// If the file is in use or was not able to be deleted, an exception should not be thrown. Trap the exception and do nothing
        /// </summary>
        /// <param name="path"></param>
        /// <remarks></remarks>
        public static void TryDeleteFile(string path)
        {
            var done = !File.Exists(path);
            var i = 0;
            while (done == false & i < DELETEATTEMPTS)
            {
                //try to delete, if it succeeds set done to true
                try
                {
                    File.Delete(path);
                    done = true;
                }
                catch (IOException ex)
                {
                    //the file is in use, so wait a second and try again
                    Thread.Sleep(1000 + (i * 100));
                    i += 1;
                }
            }
        }




        /// <summary>
        /// Trys to Delete a directory, but will retry if the directory is in use by another process until:
        /// 1. There is an unexpected error (i.e. access denied)
        /// 2. DELETEATTEMPTS is exceeded
        /// 3. The directory is successfully deleted.
        /// 
        /// If the file is in use or was not able to be deleted, an exception should not be thrown. Trap the exception and do nothing
        /// </summary>
        /// <param name="path"></param>
        /// <remarks></remarks>
        public static void TryDeleteDirectory(string path)
        {
            var done = !Directory.Exists(path);
            var i = 0;
            while (done == false & i < DELETEATTEMPTS)
            {
                //try to delete, if it succeeds set done to true
                try
                {
                    foreach (var s in Directory.GetDirectories(path))
                    {
                        TryDeleteDirectory(s);
                    }

                    foreach (var s in Directory.GetFiles(path))
                    {
                        TryDeleteFile(s);
                    }

                    Directory.Delete(path);
                    done = true;
                }
                catch (IOException ex)
                {
                    //the file is in use, so wait a second and try again
                    Thread.Sleep(1000 + (i * 100));
                    i += 1;
                }
            }
        }




        /// <summary>
        /// This code tests write access in the fastest possible way by creating a temp 0 byte file and removing it
        /// 
        /// Any exception that happens during the testing means that directory is not writeable for whatever reason.
        /// Use MoveFile instead to avoid a read lock on the file. 
        ///     Also "The Windows registry maintains write access information for each installed application, 
        ///     based on the logged-on user's specific security access. If the user logs off and logs back on, 
        ///     the application's write access permissions are refreshed. Also, if the application's file 
        ///     information has changed (for example, it has been replaced with a new build after a code change),
        ///     the registry is updated accordingly. For a user with administrative privileges, this registry 
        ///     check would never detect a case where write access was actually denied on the installation 
        ///     directory, because administrators can write anywhere by default."
        /// </summary>
        /// <param name="path"></param>
        public static bool CanWrite(string path)
        {
            var canWrite = false;

            //in this case, we need to test if we have rights to the file
            //so we need to delete and create the file as if we were opening it
            var tempPath = Path.Combine(Path.GetDirectoryName(path), Path.GetRandomFileName());

            try
            {
                if (File.Exists(path))
                {
                    File.Move(path, tempPath);
                }
                //end if
                using (var stream = new StreamWriter(path))
                {
                    stream.WriteLine("Test File");
                    stream.Flush();
                    stream.Close();
                }

                File.Delete(path);


                if (Debugger.IsAttached == false)
                {
                    //On a fast machine with a small database (5 second import), this code will attempt to read a file that is still locked, because Windows hasn't fully cleaned it up yet,
                    //and results in a crash. Waiting for the file to delete and then move back is a cleaner way to handle this
                    do
                    {
                        Application.DoEvents();
                        Thread.Sleep(1);
                    }
                    while (File.Exists(path));
                }
                //end if

                //if no exceptions, we can write to the folder
                canWrite = true;
            }
            catch (Exception)
            {
                canWrite = false;
            }
            finally
            {
                if (File.Exists(tempPath)) File.Move(tempPath, path);
            }

            //end try

            return canWrite;
        }






        #region File Path Conversions



        /// <summary>
        /// Returns True if file name contains invalid chars (and path doesn't start with .)
        /// </summary>
        /// <param name="filename"></param>
        /// <returns>System.Boolean</returns>
        /// <remarks></remarks>
        public static bool ContainsInvalidFileNameChars(string filename)
        {
            var a = new List<char>();

            a.AddRange(Path.GetInvalidFileNameChars());
            a.AddRange(@"[?:\/*""""<>|]".ToArray());

            return a.Any(c => filename.Contains(c.ToString())) || filename.StartsWith(".");
        }




        /// <summary>Check if file exists. If not, see if it exists on the mapped network drive.</summary>
        /// <param name="path"></param>
        /// <returns>System.Boolean</returns>
        /// <remarks></remarks>
        public static bool FileExists(string path)
        {
            return (System.IO.File.Exists(path) || System.IO.File.Exists(RegistryManager.ResolveMappedNetworkPath(path)));
        }



        /// <summary>Converts a fully qualified path to a relative path to another given file</summary>
        /// <param name="fromPath">The fully qualified path.</param>
        /// <param name="toPath">The path that the returned string will be relative to.</param>
        /// <remarks></remarks>
        public static string ConvertToRelativePath(string fromPath, string toPath)
        {
            if (string.IsNullOrWhiteSpace(fromPath)) throw new ArgumentNullException("fromPath");
            if (string.IsNullOrWhiteSpace(toPath)) throw new ArgumentNullException("toPath");

            var errorHeading = "Unable to set relative path." + Environment.NewLine + Environment.NewLine;
            var error = "must be on a mapped drive or a local physical drive.";
            if (fromPath.StartsWith(@"\\"))
            {
                throw new InsightException(errorHeading + "Your " + AppSettingshelpers.ProductName + " configuration file " + error); ;
            }
            else if (toPath.StartsWith(@"\\"))
            {
                throw new InsightException(errorHeading + "Adapter " + error);
            }
            //end if

            var relPath = GetRelativePath(fromPath, toPath);

            //if relative path does not apply, the relative path is the toPath
            if (relPath.Equals(toPath, StringComparison.InvariantCultureIgnoreCase))
            {
                throw new InsightException(errorHeading + "Adapter must be on the same physical drive as your " + AppSettingshelpers.ProductName + " configuration file.");
            }

            return relPath;
        }




        /// <summary>Converts a fully qualified path to a relative path to another given file</summary>
        /// <param name="fromPath">The fully qualified path.</param>
        /// <param name="toPath">The path that the returned string will be relative to.</param>
        /// <remarks></remarks>
        public static string GetRelativePath(string fromPath, string toPath)
        {
            if (string.IsNullOrWhiteSpace(fromPath)) throw new ArgumentNullException("fromPath");
            if (string.IsNullOrWhiteSpace(toPath)) throw new ArgumentNullException("toPath");


            //turn the paths into uri's object
            var fromUri = new Uri(fromPath);
            var toUri = new Uri(toPath);

            //are the uri schemes the same, such as both network or file
            if ((fromUri.Scheme != toUri.Scheme))
                //if the schemes are not the same, the relative path is not applicable
                return toPath;

            //get the relative path
            //unescaping possible utf8 or other unicode characters and swap to windows file seperator
            var relativeUri = fromUri.MakeRelativeUri(toUri);
            if (relativeUri.IsAbsoluteUri)
                //no relative path exists (e.g. different drives), the relative path is not applicable
                return toPath;
            var relativePath = Uri.UnescapeDataString(relativeUri.ToString());

            //if the toPath is a file path, swap the directory seperators to conform with windows filesystem syntax
            if (toUri.Scheme.Equals("file", StringComparison.InvariantCultureIgnoreCase))
            {
                relativePath = relativePath.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
            }

            return relativePath;
        }




        /// <summary>Convert a relative path to a non-relative path.</summary>
        /// <param name="relativePath">The relative path to resolve</param>
        /// <param name="basePath">The path that the returned string will be based on.</param>
        /// <remarks></remarks>
        public static string GetAbsolutePath(string relativePath, string basePath)
        {
            if (string.IsNullOrWhiteSpace(relativePath)) throw new ArgumentNullException("relativePath"); ;
            if (string.IsNullOrWhiteSpace(basePath)) throw new ArgumentNullException("basePath"); ;

            string absolutePath;

            //if the path is not relative, return the path as is
            if (IsRelativePath(relativePath) == false)
            {
                return relativePath;
            }

            //normalize the path containing .\ or ..\
            var d = GetDirectory(basePath); ;
            absolutePath = Uri.UnescapeDataString(Path.GetFullPath(new Uri(Path.Combine(d.FullName + "\\", relativePath)).AbsolutePath));

            return absolutePath;
        }




        /// <summary>Returns True if the given path is relative</summary>
        /// <param name="filePath">The path to analyze</param>
        /// <remarks></remarks>
        public static bool IsRelativePath(string filePath)
        {
            return !Path.IsPathRooted(filePath);
        }




        /// <summary>Retrieves the directory information from a filepath</summary>
        /// <param name="filePath">A fully qualified file path.</param>
        /// <remarks></remarks>
        private static DirectoryInfo GetDirectory(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath)) throw new ArgumentNullException("filePath");

            //parse off the package name and si file name
            var basedir = Path.GetDirectoryName(filePath);
            var d = new DirectoryInfo(basedir);
            return d;
        }


        #endregion

    }
}
