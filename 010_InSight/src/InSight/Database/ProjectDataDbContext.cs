/*
 * Entity Framework context over one project's SQLite file, ProjectData.insight, inside a project
 * folder. It maps images keyed by camera serial number and capture number, a required one-to-one
 * metadata row that shares that key, and a table of database paths.
 */
using System;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Diagnostics;
using System.Reflection;
using InSight.Project;
using P1Infrastructure.Logging;

namespace InSight.Database
{
    internal class ProjectDataDbContext : DbContext
    {
        /// <summary>
        /// Folder holding the database file; fixed when the context is constructed.
        /// </summary>
        private readonly string _folderPath;

        public DbSet<ImageData> Images { get; set; }
        public DbSet<DatabasePathContainer> DatabasePaths { get; set; }

        /// <summary>
        /// A null folder falls back to the current project of the running application.
        /// </summary>
        public ProjectDataDbContext(string folderPath = null)
        {
            _folderPath = folderPath ?? IApplicationContext.Current.CurrentProject;
            // With lazy loading off, navigations such as MetaData stay unloaded unless queried
            // explicitly, for example with Include.
            ChangeTracker.LazyLoadingEnabled = false;
        }

        protected override void OnConfiguring(DbContextOptionsBuilder optionsBuilder)
        {
            // The folder and file name are joined with a backslash, so a folder of C:\P gives
            // C:\P\ProjectData.insight; migrations are looked up in this assembly.
            optionsBuilder
                .UseSqlite($"Filename={_folderPath}\\ProjectData.insight",
                    options => options.MigrationsAssembly(Assembly.GetExecutingAssembly().FullName));
            // Pending model changes are ignored rather than reported when the context is used.
            optionsBuilder.ConfigureWarnings(w => w.Ignore(RelationalEventId.PendingModelChangesWarning));
            base.OnConfiguring(optionsBuilder);
        }

        protected override void OnModelCreating(ModelBuilder modelBuilder)
        {
            modelBuilder.Entity<ImageData>().ToTable("Images");

            modelBuilder.Entity<ImageData>(img =>
            {
                // With this composite key the same capture number may repeat across cameras but
                // not within one camera.
                img.HasKey(i => new { i.CameraSerialNo, i.CaptureNumber });
                img.Property(i => i.RelativeRawPath).IsRequired();
                img.Property(i => i.CustomTag);
                img.Property(i => i.SerializedConvertConfig);
                img.Property(i => i.IsHidden);
                img.Property(i => i.IsSelected);
                img.Property(i => i.Quality);
                img.Property(i => i.IsProcessed);
                img.Property(i => i.FailedProcessing);
                img.Property(i => i.LastProcessRecipe);
                img.Property(i => i.LastProcessFilePath);
                img.Property(i => i.LastProcessDateTime);
                img.Property(i => i.ErrorMessage);

                // Ignored members get no columns and are neither saved nor loaded.
                img.Ignore(i => i.Name);
                img.Ignore(i => i.PreviewState);
                img.Ignore(i => i.Preview);
                img.Ignore(i => i.ConvertConfig);
                img.Ignore(i => i.AbsoluteRawPath);
                img.Ignore(i => i.AbsoluteRawPathCompact);
                img.Ignore(i => i.Status);
                img.Ignore(i => i.IsNotifying);

                // Metadata uses the image's own key as its foreign key, so each image has exactly
                // one metadata row with matching serial number and capture number; the same
                // relationship is described again from the metadata side below.
                img.HasOne(i => i.MetaData).WithOne()
                    .HasForeignKey<ImageMetaData>(i => new { i.CameraSerialNo, i.CaptureNumber })
                    .IsRequired();
            });

            modelBuilder.Entity<ImageMetaData>(imgMd =>
            {
                imgMd.HasKey(i => new { i.CameraSerialNo, i.CaptureNumber });
                
                imgMd.HasOne<ImageData>().WithOne(i => i.MetaData)
                    .HasForeignKey<ImageMetaData>(i => new { i.CameraSerialNo, i.CaptureNumber })
                    .IsRequired();
            });

            modelBuilder.Entity<DatabasePathContainer>()
                .ToTable("DatabasePaths");
            
            modelBuilder.Entity<DatabasePathContainer>(prj =>
            {
                // Each path can be stored only once.
                prj.HasKey(i => i.DatabasePath);
                prj.Property(i => i.Created)
                    .HasDefaultValueSql("date('now')");
            });

            base.OnModelCreating(modelBuilder);
        }
    }

    /// <summary>
    /// One row of the DatabasePaths table.
    /// </summary>
    internal class DatabasePathContainer
    {
        public string DatabasePath { get; set; }
        public DateTime Created { get; set; }
    }
}
