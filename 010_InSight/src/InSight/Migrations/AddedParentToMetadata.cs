/*
 * Moves the link between image rows and metadata rows off two extra nullable columns on Images and
 * onto the Images composite primary key, so an image and its metadata share the same
 * (CameraSerialNo, CaptureNumber) values. Up removes the old foreign key, its index and both
 * Metadata* columns, then points the key columns at ImageMetadataEntity with cascade delete. Down
 * runs the same steps in reverse. BuildTargetModel records the resulting model, in which
 * ImageDataEntity is the required dependent of ImageMetadataEntity in a one-to-one relationship.
 */
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore;
using InSight.Database;

#nullable disable

namespace InSight.Migrations
{
    [DbContext(typeof(ProjectDataDbContext))]
    [Migration("20240603115101_AddedParentToMetadata")]
    public partial class AddedParentToMetadata : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // The old foreign key is dropped first because it is defined over the columns that are
            // removed below.
            migrationBuilder.DropForeignKey(
                name: "FK_Images_ImageMetadataEntity_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images");

            // This index covers exactly the two Metadata* columns, so it is removed before them.
            migrationBuilder.DropIndex(
                name: "IX_Images_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images");

            // Values in the two Metadata* columns are not copied anywhere. After Up, an Images row
            // links to the metadata row whose key equals its own key.
            migrationBuilder.DropColumn(
                name: "MetadataCameraSerialNo",
                table: "Images");

            migrationBuilder.DropColumn(
                name: "MetadataCaptureNumber",
                table: "Images");

            // The foreign key reuses the Images primary key columns. An Images row keyed (S, 5)
            // refers to the ImageMetadataEntity row keyed (S, 5), and deleting that metadata row
            // deletes the image row through Cascade.
            migrationBuilder.AddForeignKey(
                name: "FK_Images_ImageMetadataEntity_CameraSerialNo_CaptureNumber",
                table: "Images",
                columns: new[] { "CameraSerialNo", "CaptureNumber" },
                principalTable: "ImageMetadataEntity",
                principalColumns: new[] { "CameraSerialNo", "CaptureNumber" },
                onDelete: ReferentialAction.Cascade);
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Down first removes the shared-key constraint so that the separate-column link can be
            // rebuilt.
            migrationBuilder.DropForeignKey(
                name: "FK_Images_ImageMetadataEntity_CameraSerialNo_CaptureNumber",
                table: "Images");

            // The column is re-added as nullable with no default, so every existing row gets null
            // here. The earlier link values are not restored.
            migrationBuilder.AddColumn<string>(
                name: "MetadataCameraSerialNo",
                table: "Images",
                type: "TEXT",
                nullable: true);

            // This ulong key part is stored as INTEGER, matching the CaptureNumber column it
            // references in the foreign key below.
            migrationBuilder.AddColumn<ulong>(
                name: "MetadataCaptureNumber",
                table: "Images",
                type: "INTEGER",
                nullable: true);

            migrationBuilder.CreateIndex(
                name: "IX_Images_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images",
                columns: new[] { "MetadataCameraSerialNo", "MetadataCaptureNumber" });

            // No onDelete is passed, so AddForeignKey uses its NoAction default. Unlike the
            // constraint that Up creates, this one does not cascade.
            migrationBuilder.AddForeignKey(
                name: "FK_Images_ImageMetadataEntity_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images",
                columns: new[] { "MetadataCameraSerialNo", "MetadataCaptureNumber" },
                principalTable: "ImageMetadataEntity",
                principalColumns: new[] { "CameraSerialNo", "CaptureNumber" });
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            modelBuilder.HasAnnotation("ProductVersion", "7.0.8");

            modelBuilder.Entity("InSight.Database.ImageDataEntity", b =>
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

                    // Because this composite key also serves as the foreign key defined at the end
                    // of the method, each image can match at most one metadata row.
                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("Images", (string)null);
                });

            modelBuilder.Entity("InSight.Database.ImageMetadataEntity", b =>
                {
                    // The two key columns are ordered CameraSerialNo first and CaptureNumber
                    // second, matching the key. RemoveParentFromMetadata later swaps this order.
                    b.Property<string>("CameraSerialNo")
                        .HasColumnOrder(1)
                        .HasColumnType("TEXT");

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnOrder(2)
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

                    b.ToTable("ImageMetadataEntity");
                });

            modelBuilder.Entity("InSight.Database.ImageDataEntity", b =>
                {
                    // ImageMetadataEntity is the principal. IsRequired means every image row needs
                    // a matching metadata row, and Cascade means deleting the metadata removes the
                    // image.
                    b.HasOne("InSight.Database.ImageMetadataEntity", "Metadata")
                        .WithOne("ImageData")
                        .HasForeignKey("InSight.Database.ImageDataEntity", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();

                    // With navigations on both sides, ImageDataEntity.Metadata and
                    // ImageMetadataEntity.ImageData let each row reach the other.
                    b.Navigation("Metadata");
                });

            modelBuilder.Entity("InSight.Database.ImageMetadataEntity", b =>
                {
                    b.Navigation("ImageData");
                });
#pragma warning restore 612, 618
        }
    }
}
