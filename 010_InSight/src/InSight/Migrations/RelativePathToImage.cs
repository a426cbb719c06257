/*
 * Removes the primary key from the DatabasePaths table and lets its DatabasePath column hold
 * nulls; Down makes the column required again and puts the key back. Its ID sorts between
 * RelativePathToImages and DatabasePath, and DatabasePath's Up repeats Down's steps.
 * BuildTargetModel describes the model after Up, in which DatabasePathContainer has no declared
 * key while the image tables are unchanged.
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
    [Migration("20240605141814_RelativePathToImage")]
    public class RelativePathToImage : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // The key is dropped before the column is altered, which is the reverse of the order
            // Down uses to rebuild it.
            migrationBuilder.DropPrimaryKey(
                name: "PK_DatabasePaths",
                table: "DatabasePaths");

            // Once this runs, DatabasePath may be NULL, and nothing in the schema rejects two rows
            // with the same path.
            migrationBuilder.AlterColumn<string>(
                name: "DatabasePath",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: true,
                oldClrType: typeof(string),
                oldType: "TEXT");
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Down makes the column required before re-adding the key. defaultValue is the value
            // used when an insert omits the column.
            migrationBuilder.AlterColumn<string>(
                name: "DatabasePath",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValue: "",
                oldClrType: typeof(string),
                oldType: "TEXT",
                oldNullable: true);

            // Re-adding the key fails if rows written while the key was absent share a
            // DatabasePath value.
            migrationBuilder.AddPrimaryKey(
                name: "PK_DatabasePaths",
                table: "DatabasePaths",
                column: "DatabasePath");
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            // Notes the EF Core version that generated this snapshot; the schema is not affected.
            modelBuilder.HasAnnotation("ProductVersion", "7.0.20");

            // No HasKey call follows for DatabasePathContainer, which matches the PK_DatabasePaths
            // drop in Up.
            modelBuilder.Entity("InSight.Database.DatabasePathContainer", b =>
                {
                    b.Property<string>("DatabasePath")
                        .HasColumnType("TEXT");

                    b.ToTable("DatabasePaths");
                });

            // Images rows are identified by CameraSerialNo together with CaptureNumber, a
            // composite key.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    // RelativeRawPath must hold a value for every image. CustomTag and
                    // SerializedConvertConfig may be null, since nullable reference types are off
                    // here.
                    b.Property<string>("RelativeRawPath")
                        .IsRequired()
                        .HasColumnType("TEXT");

                    b.Property<string>("SerializedConvertConfig")
                        .HasColumnType("TEXT");

                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("Images");
                });

            // ImageMetaData is keyed on the same two columns as ImageData, which the relationship
            // below relies on.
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

                    // BlackTimeStamp and CaptureTimeStamp are unsigned 32-bit values kept in
                    // INTEGER columns.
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

                    // GpsTimeStampUTC is a DateTime held in a TEXT column.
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

            // The relationship is configured in a separate Entity call after every entity type has
            // been declared.
            modelBuilder.Entity("InSight.Project.ImageMetaData", b =>
                {
                    // The metadata's key columns also act as its foreign key to ImageData, so a
                    // metadata row cannot exist without its image. Deleting the image cascades to
                    // the metadata. The null argument leaves ImageMetaData without a navigation to
                    // its image.
                    b.HasOne("InSight.Project.ImageData", null)
                        .WithOne("MetaData")
                        .HasForeignKey("InSight.Project.ImageMetaData", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();
                });

            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    // ImageData reaches its metadata through the MetaData navigation.
                    b.Navigation("MetaData");
                });
#pragma warning restore 612, 618
        }
    }
}
