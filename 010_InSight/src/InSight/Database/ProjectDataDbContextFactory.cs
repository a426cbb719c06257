/*
 * Builds a ProjectDataDbContext for a folder taken from the command-line arguments and brings the
 * database schema up to date before returning it.
 */
using System.Reflection;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Design;
using Microsoft.EntityFrameworkCore.Diagnostics;

namespace InSight.Database;

/// <summary>
/// Factory used at design-time by EF Core Tools when it needs to generate migrations.
/// </summary>
internal class ProjectDataDbContextFactory : BaseDesignTimeDbContextFactory<ProjectDataDbContext>
{
    #region Methods...

    /// <inheritdoc />
    public override ProjectDataDbContext CreateDbContext(string[] args)
    {
        var optionsBuilder = new DbContextOptionsBuilder<ProjectDataDbContext>();
        // GetFolderPath is inherited from the base design-time factory and turns the tool
        // arguments into the database folder.
        var folderPath = GetFolderPath(args);
        optionsBuilder
            .UseSqlite($"Filename={folderPath}\\Project.insight",
                options =>
                {
                    options.MigrationsAssembly(Assembly.GetExecutingAssembly().FullName);
                });

        var dbContext = new ProjectDataDbContext(folderPath);
        // Migrate runs only when migrations are pending, so a database that is already current is
        // returned unchanged.
        if (dbContext.Database.GetPendingMigrations().Any())
        {
            dbContext.Database.Migrate();
        }

        return dbContext;
    }

    #endregion
}
