/*
 * Base for Entity Framework design-time context factories: subclasses build the context in
 * CreateDbContext and can call GetFolderPath to take a target folder from the tool's arguments.
 */
using P1Infrastructure.Logging;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Design;
using System;
using System.IO;

namespace InSight.Database
{
    internal abstract class BaseDesignTimeDbContextFactory<T> : IDesignTimeDbContextFactory<T> where T : DbContext
    {
        public abstract T CreateDbContext(string[] args);

        /// <summary>
        /// Returns the first argument, creating that folder if needed, or an empty string when no
        /// arguments are passed; any further arguments are ignored.
        /// </summary>
        protected string GetFolderPath(string[] args)
        {
            string folderPath = "";

            if (args.Length == 0)
            {
                return folderPath;
            }

            folderPath = args[0];

            EnsureFolderCreated(folderPath);

            return folderPath;
        }

        private void EnsureFolderCreated(string folderPath)
        {
            // Creation errors are logged, not thrown, so the caller still gets the path.
            try
            {
                if (!Directory.Exists(folderPath))
                {
                    Directory.CreateDirectory(folderPath);
                }
            }
            catch (Exception e)
            {
                Logger.LogError($"BaseDesignTimeDbContextFactory: failed creating project folder at {folderPath}. {e.Message}");
            }
        }
    }
}
