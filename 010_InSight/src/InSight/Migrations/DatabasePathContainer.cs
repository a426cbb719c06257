/*
 * Replaces the single-column ProjectData table with a DatabasePaths table holding the same values,
 * as a schema migration for ProjectDataDbContext. Up creates the new table, copies every stored
 * path across with raw SQL and then drops the old table, so these steps must run in that order.
 * Down reverses the table swap. BuildTargetModel describes the model the schema matches once Up
 * has run: DatabasePaths plus the image tables and their one-to-one metadata link.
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
    [Migration("20240605134616_DatabasePathContainer")]
    public class DatabasePathContainer : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // DatabasePath is both the only column and the primary key, so each path can appear
            // once; because ProjectData used the same column as its key, the copy below cannot
            // produce duplicate keys.
            migrationBuilder.CreateTable(
                name: "DatabasePaths",
                columns: table => new
                {
                    DatabasePath = table.Column<string>(type: "TEXT", nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_DatabasePaths", x => x.DatabasePath);
                });

            // Stored paths are copied from ProjectData into DatabasePaths before ProjectData is dropped.
            migrationBuilder.Sql(
                "INSERT INTO \"DatabasePaths\" (\"DatabasePath\") SELECT \"DatabasePath\" FROM \"ProjectData\";");

            // Dropping comes last: if it ran before the INSERT, the SELECT would fail on a missing
            // table and the stored paths would be lost.
            migrationBuilder.DropTable(
                name: "ProjectData");
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Down drops DatabasePaths first and then rebuilds ProjectData with the shape it had
            // before Up, a non-null TEXT DatabasePath as primary key.
            migrationBuilder.DropTable(
                name: "DatabasePaths");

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
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            modelBuilder
                .HasAnnotation("ProductVersion", "7.0.20");

            // Entities are referenced by type-name strings, so this block does not depend on the
            // current CLR classes.
            modelBuilder.Entity("InSight.Database.DatabasePathContainer", b =>
                {
                    b.Property<string>("DatabasePath")
                        .HasColumnType("TEXT");

                    b.HasKey("DatabasePath");

                    b.ToTable("DatabasePaths");
                });

            // ImageData maps to Images with a composite key of camera serial number and capture
            // number; RawPath is the only property marked required, while the key columns are
            // non-null as key parts.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    // Unsigned integer properties such as this ulong are stored in SQLite INTEGER
                    // columns, and doubles go to REAL.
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

            // ImageMetaData uses the same composite key as ImageData, which lets that key pair
            // double as the foreign key configured further down.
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

                    // SQLite has no native date type, so the DateTime is kept as TEXT.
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

            // A second block for the same entity name adds to the earlier configuration rather
            // than replacing it; it holds only the relationship.
            modelBuilder.Entity("InSight.Project.ImageMetaData", b =>
                {
                    // One-to-one link: the null argument means ImageMetaData has no navigation
                    // back, MetaData is the navigation on ImageData, the key columns serve as
                    // foreign key so an image has at most one metadata row, deleting an image
                    // deletes its metadata, and a metadata row needs an existing image.
                    b.HasOne("InSight.Project.ImageData", null)
                        .WithOne("MetaData")
                        .HasForeignKey("InSight.Project.ImageMetaData", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();
                });

            // Registers MetaData as the navigation on ImageData for the relationship set up above.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Navigation("MetaData");
                });
#pragma warning restore 612, 618
        }
    }
}
