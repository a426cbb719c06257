/*
 * Reverses which side of the image/metadata one-to-one relationship holds the foreign key. After
 * Up, the ImageMetadataEntity key (CameraSerialNo, CaptureNumber) references the Images key
 * instead of the reverse. An image row then no longer needs metadata, while every metadata row
 * needs its image. Up drops the Images-to-metadata constraint, swaps the recorded column positions
 * of the two metadata key columns, and adds the new constraint with cascade delete, and Down
 * undoes each step in reverse order. BuildTargetModel records the outcome, with ImageDataEntity as
 * principal and ImageDataEntity.Metadata as the only navigation.
 */
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore;

#nullable disable

namespace InSight.Migrations
{
    /// <inheritdoc />
    [DbContext(typeof(InSight.Database.ProjectDataDbContext))]
    [Migration("20240603122858_RemoveParentFromMetadata")]
    public partial class RemoveParentFromMetadata : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // This is the constraint that AddedParentToMetadata created. Removing it means Images
            // rows no longer need a matching metadata row.
            migrationBuilder.DropForeignKey(
                name: "FK_Images_ImageMetadataEntity_CameraSerialNo_CaptureNumber",
                table: "Images");

            // Only the Relational:ColumnOrder annotation changes here, from 2 to 1. Type INTEGER
            // and non-null match the old values, so the call serves only to record CaptureNumber
            // as the first column.
            migrationBuilder.AlterColumn<ulong>(
                name: "CaptureNumber",
                table: "ImageMetadataEntity",
                type: "INTEGER",
                nullable: false,
                oldClrType: typeof(ulong),
                oldType: "INTEGER")
                .Annotation("Relational:ColumnOrder", 1)
                .OldAnnotation("Relational:ColumnOrder", 2);

            // Paired with the previous call, this moves CameraSerialNo from position 1 to 2 and
            // completes the swap. The primary key definition still lists CameraSerialNo first, so
            // the key order is unaffected.
            migrationBuilder.AlterColumn<string>(
                name: "CameraSerialNo",
                table: "ImageMetadataEntity",
                type: "TEXT",
                nullable: false,
                oldClrType: typeof(string),
                oldType: "TEXT")
                .Annotation("Relational:ColumnOrder", 2)
                .OldAnnotation("Relational:ColumnOrder", 1);

            // In the new direction, a metadata row keyed (S, 5) requires an Images row keyed (S,
            // 5). Deleting that image removes its metadata through Cascade, and an image without
            // metadata is now allowed.
            migrationBuilder.AddForeignKey(
                name: "FK_ImageMetadataEntity_Images_CameraSerialNo_CaptureNumber",
                table: "ImageMetadataEntity",
                columns: new[] { "CameraSerialNo", "CaptureNumber" },
                principalTable: "Images",
                principalColumns: new[] { "CameraSerialNo", "CaptureNumber" },
                onDelete: ReferentialAction.Cascade);
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Down removes the metadata-to-Images constraint first so that the column positions
            // and the reverse constraint can be restored.
            migrationBuilder.DropForeignKey(
                name: "FK_ImageMetadataEntity_Images_CameraSerialNo_CaptureNumber",
                table: "ImageMetadataEntity");

            // This mirrors the Up change and returns CaptureNumber to position 2.
            migrationBuilder.AlterColumn<ulong>(
                name: "CaptureNumber",
                table: "ImageMetadataEntity",
                type: "INTEGER",
                nullable: false,
                oldClrType: typeof(ulong),
                oldType: "INTEGER")
                .Annotation("Relational:ColumnOrder", 2)
                .OldAnnotation("Relational:ColumnOrder", 1);

            // CameraSerialNo goes back to position 1, so the positions again follow the key order
            // (CameraSerialNo, CaptureNumber).
            migrationBuilder.AlterColumn<string>(
                name: "CameraSerialNo",
                table: "ImageMetadataEntity",
                type: "TEXT",
                nullable: false,
                oldClrType: typeof(string),
                oldType: "TEXT")
                .Annotation("Relational:ColumnOrder", 1)
                .OldAnnotation("Relational:ColumnOrder", 2);

            // This recreates the cascade constraint that Up dropped first, which makes Images the
            // dependent again.
            migrationBuilder.AddForeignKey(
                name: "FK_Images_ImageMetadataEntity_CameraSerialNo_CaptureNumber",
                table: "Images",
                columns: new[] { "CameraSerialNo", "CaptureNumber" },
                principalTable: "ImageMetadataEntity",
                principalColumns: new[] { "CameraSerialNo", "CaptureNumber" },
                onDelete: ReferentialAction.Cascade);
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            // Model snapshot after Up, with obsolete-member warnings 612 and 618 suppressed around
            // it.
            modelBuilder.HasAnnotation("ProductVersion", "7.0.8");

            // The Images entity is defined exactly as in AddedParentToMetadata. Only the
            // relationship and the metadata column positions differ.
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

                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    b.ToTable("Images", (string)null);
                });

            modelBuilder.Entity("InSight.Database.ImageMetadataEntity", b =>
                {
                    // Positions 2 and 1 here match what the AlterColumn calls in Up set. HasKey
                    // below still names CameraSerialNo first, so the key itself does not change.
                    b.Property<string>("CameraSerialNo")
                        .HasColumnOrder(2)
                        .HasColumnType("TEXT");

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnOrder(1)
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

            modelBuilder.Entity("InSight.Database.ImageMetadataEntity", b =>
                {
                    // Because the navigation name is null, ImageMetadataEntity has no property
                    // pointing back to its image, while WithOne("Metadata") keeps that navigation
                    // on ImageDataEntity. The foreign key sits on the metadata key columns, is
                    // required, and cascades deletes from image to metadata.
                    b.HasOne("InSight.Database.ImageDataEntity", null)
                        .WithOne("Metadata")
                        .HasForeignKey("InSight.Database.ImageMetadataEntity", "CameraSerialNo", "CaptureNumber")
                        .OnDelete(DeleteBehavior.Cascade)
                        .IsRequired();
                });

            // The only navigation left is ImageDataEntity.Metadata, which is reached from the
            // principal side.
            modelBuilder.Entity("InSight.Database.ImageDataEntity", b =>
                {
                    b.Navigation("Metadata");
                });
#pragma warning restore 612, 618
        }
    }
}
