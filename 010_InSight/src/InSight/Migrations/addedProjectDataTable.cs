/*
 * Adds a ProjectData table whose only column, DatabasePath, is also its primary key, as a schema
 * migration for ProjectDataDbContext. Up creates the table and Down drops it, with no data moved
 * in either direction. BuildTargetModel describes the model the schema matches after Up: the image
 * tables with their one-to-one metadata link plus the new ProjectData entity. Its migration
 * identifier sorts before DatabasePathContainer's, so EF Core applies it first, and that later
 * migration moves the stored paths into DatabasePaths and drops this table.
 */
using System;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using InSight.Database;

#nullable disable

namespace InSight.Migrations
{
    /// <inheritdoc />
    [DbContext(typeof(ProjectDataDbContext))]
    [Migration("20240605133907_addedProjectDataTable")]
    public class addedProjectDataTable : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // The primary key makes DatabasePath unique and non-null; inserting the same path
            // twice fails instead of adding a second row.
            migrationBuilder.CreateTable(
                name: "ProjectData",
                columns: table => new
                {
                    DatabasePath = table.Column<string>(type: "TEXT", nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_ProjectData", x => x.DatabasePath);
                });
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Dropping the table also discards every path stored in it.
            migrationBuilder.DropTable(
                name: "ProjectData");
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            // Records a tool version as a model annotation; it has no effect on the schema.
            modelBuilder
                .HasAnnotation("ProductVersion", "7.0.20");

            // ImageData maps to Images, keyed by camera serial number plus capture number; beyond
            // the key parts only RawPath is required.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    b.Property<string>("RawPath")
                        .IsRequired()
                        .HasColumnType("TEXT");

                    b.Property<string>("SerializedConvertConfig")
                        .HasColumnType("TEXT");

                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("Images");
                });

            // ImageMetaData shares ImageData's composite key, and that same key pair serves as its
            // foreign key in the relationship block below.
            modelBuilder.Entity("InSight.Project.ImageMetaData", b =>
                {
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER");

                    b.Property<double>("Altitude")
                        .HasColumnType("REAL");

                    b.Property<double>("Aperture")
                        .HasColumnType("REAL");

                    b.Property<double>("BlackFrameTemperature")
                        .HasColumnType("REAL");

                    b.Property<uint>("BlackTimeStamp")
                        .HasColumnType("INTEGER");

                    b.Property<uint>("CaptureTimeStamp")
                        .HasColumnType("INTEGER");

                    b.Property<string>("DateTimeOriginal")
                        .HasColumnType("TEXT");

                    b.Property<double>("ExposureBias")
                        .HasColumnType("REAL");

                    b.Property<string>("Firmware")
                        .HasColumnType("TEXT");

                    b.Property<double>("FocalLength")
                        .HasColumnType("REAL");

                    b.Property<uint>("GpsEventId")
                        .HasColumnType("INTEGER");

                    // SQLite has no date type, so DateTime is kept in a TEXT column; unsigned
                    // integers go to INTEGER and doubles to REAL.
                    b.Property<DateTime>("GpsTimeStampUTC")
                        .HasColumnType("TEXT");

                    b.Property<int>("Height")
                        .HasColumnType("INTEGER");

                    b.Property<double>("ImageFrameTempStart")
                        .HasColumnType("REAL");

                    b.Property<double>("ImageFrameTemperature")
                        .HasColumnType("REAL");

                    b.Property<int>("Iso")
                        .HasColumnType("INTEGER");

                    b.Property<double>("Latitude")
                        .HasColumnType("REAL");

                    b.Property<string>("Lens")
                        .HasColumnType("TEXT");

                    b.Property<double>("Longitude")
                        .HasColumnType("REAL");

                    b.Property<string>("Model")
                        .HasColumnType("TEXT");

                    b.Property<int>("Orientation")
                        .HasColumnType("INTEGER");

                    b.Property<double>("Pitch")
                        .HasColumnType("REAL");

                    b.Property<double>("PixelSizeUm")
                        .HasColumnType("REAL");

                    b.Property<double>("Roll")
                        .HasColumnType("REAL");

                    b.Property<double>("ShutterSpeed")
                        .HasColumnType("REAL");

                    b.Property<double>("ShutterTemperature")
                        .HasColumnType("REAL");

                    b.Property<int>("Width")
                        .HasColumnType("INTEGER");

                    b.Property<double>("Yaw")
                        .HasColumnType("REAL");

                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("ImageMetaData");
                });

            // ProjectData as an entity appears only in this model; the model after
            // DatabasePathContainer replaces it with DatabasePathContainer mapped to
            // DatabasePaths.
            modelBuilder.Entity("InSight.Project.ProjectData", b =>
                {
                    b.Property<string>("DatabasePath")
                        .HasColumnType("TEXT");

                    b.HasKey("DatabasePath");

                    b.ToTable("ProjectData");
                });

            // This repeated entity block extends the earlier ImageMetaData configuration: a
            // required one-to-one link to ImageData with no navigation on the metadata side,
            // MetaData as navigation on ImageData, and cascade delete, so removing an image
            // removes its metadata row.
            modelBuilder.Entity("InSight.Project.ImageMetaData", b =>
                {
                    b.HasOne("InSight.Project.ImageData", null)
                        .WithOne("MetaData")
                        .HasForeignKey("InSight.Project.ImageMetaData", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();
                });

            // Names MetaData as the navigation on ImageData for that relationship.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Navigation("MetaData");
                });
#pragma warning restore 612, 618
        }
    }
}
