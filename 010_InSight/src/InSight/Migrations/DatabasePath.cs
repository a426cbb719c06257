/*
 * Restores a primary key on the DatabasePaths table. Up makes the DatabasePath column required and
 * then keys the table on it, and Down removes that key before the column may hold nulls again. Its
 * ID sorts after the RelativePathToImage migration, whose Up runs the opposite steps. Applying
 * both in order therefore leaves DatabasePaths as it was before RelativePathToImage.
 * BuildTargetModel records the whole model EF Core expects once Up has run, and the tooling
 * compares against it when the next migration is generated.
 */
using System;
using InSight.Database;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    /// <inheritdoc />
    [DbContext(typeof(ProjectDataDbContext))]
    [Migration("20240605142409_DatabasePath")]
    public class DatabasePath : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // The column is made non-nullable before it becomes the key, so this step runs first.
            // defaultValue supplies the value used when an insert leaves the column out.
            migrationBuilder.AlterColumn<string>(
                name: "DatabasePath",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValue: "",
                oldClrType: typeof(string),
                oldType: "TEXT",
                oldNullable: true);

            // Adding the key fails if the table already holds two rows with the same DatabasePath,
            // because a primary key requires unique values.
            migrationBuilder.AddPrimaryKey(
                name: "PK_DatabasePaths",
                table: "DatabasePaths",
                column: "DatabasePath");
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Down undoes Up in reverse order: the key that Up added last is removed first, and
            // the column change is undone afterwards.
            migrationBuilder.DropPrimaryKey(
                name: "PK_DatabasePaths",
                table: "DatabasePaths");

            // Returns the column to nullable text; the old type given here describes the required
            // column that Up left behind.
            migrationBuilder.AlterColumn<string>(
                name: "DatabasePath",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: true,
                oldClrType: typeof(string),
                oldType: "TEXT");
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            // Records the EF Core version that produced this model snapshot; it has no effect on
            // the schema.
            modelBuilder.HasAnnotation("ProductVersion", "7.0.20");

            // In this snapshot DatabasePathContainer is keyed on DatabasePath, matching the
            // PK_DatabasePaths key that Up adds. The RelativePathToImage snapshot declares no key
            // for it.
            modelBuilder.Entity("InSight.Database.DatabasePathContainer", b =>
                {
                    b.Property<string>("DatabasePath")
                        .HasColumnType("TEXT");

                    b.HasKey("DatabasePath");

                    b.ToTable("DatabasePaths");
                });

            // ImageData is stored in Images and identified by the pair of CameraSerialNo and
            // CaptureNumber. One camera can have many captures, and a capture number may repeat
            // across cameras.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    // The unsigned 64-bit CaptureNumber is held in an INTEGER column.
                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    // RelativeRawPath is the only non-key string here marked required; the others
                    // stay nullable because nullable reference types are disabled in this file.
                    b.Property<string>("RelativeRawPath")
                        .IsRequired()
                        .HasColumnType("TEXT");

                    b.Property<string>("SerializedConvertConfig")
                        .HasColumnType("TEXT");

                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("Images");
                });

            // ImageMetaData uses the same two-column key as ImageData, so at most one metadata row
            // can match each image.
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

                    // GpsTimeStampUTC is a DateTime that is stored as TEXT.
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

            // A second Entity call for the same type adds the relationship once both entity types
            // have been declared.
            modelBuilder.Entity("InSight.Project.ImageMetaData", b =>
                {
                    // The foreign key reuses the metadata's own key columns, so a metadata row
                    // needs an existing image. Cascade removes the metadata when its image is
                    // deleted. The null argument means ImageMetaData has no navigation back to
                    // ImageData.
                    b.HasOne("InSight.Project.ImageData", null)
                        .WithOne("MetaData")
                        .HasForeignKey("InSight.Project.ImageMetaData", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();
                });

            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    // MetaData is the navigation on ImageData that reaches its single metadata
                    // row.
                    b.Navigation("MetaData");
                });
#pragma warning restore 612, 618
        }
    }
}
