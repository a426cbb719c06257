/*
 * Renames the Images column RawPath to RelativeRawPath, and Down renames it back. Its ID sorts
 * first of the three migrations here, so it runs before the DatabasePaths key is dropped and later
 * restored. BuildTargetModel states the model after the rename, with DatabasePathContainer still
 * keyed on DatabasePath.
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
    [Migration("20240605135358_RelativePathToImages")]
    public class RelativePathToImages : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // A rename keeps the stored values, while a drop followed by an add would lose them.
            // The values are not rewritten, so paths already stored keep the form they had.
            migrationBuilder.RenameColumn(
                name: "RawPath",
                table: "Images",
                newName: "RelativeRawPath");
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Down only renames the column and leaves its contents alone, so Up and Down can be
            // applied back and forth without losing data.
            migrationBuilder.RenameColumn(
                name: "RelativeRawPath",
                table: "Images",
                newName: "RawPath");
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            // Marks which EF Core version produced this snapshot; no table changes follow from it.
            modelBuilder.HasAnnotation("ProductVersion", "7.0.20");

            // DatabasePathContainer is still keyed on DatabasePath at this point; the key is
            // dropped only by the next migration.
            modelBuilder.Entity("InSight.Database.DatabasePathContainer", b =>
                {
                    b.Property<string>("DatabasePath")
                        .HasColumnType("TEXT");

                    b.HasKey("DatabasePath");

                    b.ToTable("DatabasePaths");
                });

            // ImageData rows in Images are identified by the combination of CameraSerialNo and
            // CaptureNumber.
            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    // CaptureNumber is an unsigned 64-bit value stored as INTEGER.
                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    // The renamed column is required, so every image row must carry a value for
                    // it.
                    b.Property<string>("RelativeRawPath")
                        .IsRequired()
                        .HasColumnType("TEXT");

                    // SerializedConvertConfig has no IsRequired call and may therefore be null.
                    b.Property<string>("SerializedConvertConfig")
                        .HasColumnType("TEXT");

                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("Images");
                });

            // ImageMetaData shares the two-column key of ImageData, pairing each metadata row with
            // one image.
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

                    // The DateTime GpsTimeStampUTC is held in a TEXT column.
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

            // The link between the two image tables is set up in a later Entity call, after both
            // types are declared.
            modelBuilder.Entity("InSight.Project.ImageMetaData", b =>
                {
                    // The metadata's key columns double as its foreign key, so each metadata row
                    // needs a matching image. Cascade deletes the metadata together with the
                    // image. The null argument means there is no navigation from metadata to
                    // image.
                    b.HasOne("InSight.Project.ImageData", null)
                        .WithOne("MetaData")
                        .HasForeignKey("InSight.Project.ImageMetaData", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();
                });

            modelBuilder.Entity("InSight.Project.ImageData", b =>
                {
                    // MetaData is the navigation from an image to its one metadata row.
                    b.Navigation("MetaData");
                });
#pragma warning restore 612, 618
        }
    }
}
