/*
 * Moves the Images table from being keyed by RawPath to a composite key of camera serial and
 * capture number, and replaces the old two-column metadata table with a full metadata table keyed
 * the same way. Images link to that table through a nullable pair of columns under a foreign key.
 * Up works in dependency order: it drops the old key, adds and fills the new columns, and only
 * then adds the new key, the metadata table, its index and the foreign key. Down undoes these
 * steps roughly in reverse, and BuildTargetModel records the resulting model shape for Entity
 * Framework to compare later changes against.
 */
using System;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    /// <inheritdoc />
    [DbContext(typeof(Database.ProjectDataDbContext))]
    [Migration("20240603111753_FullImageMetadata")]
    public class FullImageMetadata : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Any rows in the old metadata table are discarded here, and Down recreates the table
            // empty.
            migrationBuilder.DropTable(
                name: "ImageMetadataDataEntity");

            // The path-based key must be removed before a new key with the same name PK_Images can
            // be added on other columns.
            migrationBuilder.DropPrimaryKey(
                name: "PK_Images",
                table: "Images");

            // Every existing row gets the empty serial, so CaptureNumber alone must tell those
            // rows apart. For example, rows with rowid 1, 2 and 3 end up with the keys ("", 1),
            // ("", 2) and ("", 3).
            migrationBuilder.AddColumn<string>(
                name: "CameraSerialNo",
                table: "Images",
                type: "TEXT",
                nullable: false,
                defaultValue: "");

            // Existing rows receive capture number 0 alongside the empty serial, and are given
            // distinct capture numbers before the new key is added.
            migrationBuilder.AddColumn<ulong>(
                name: "CaptureNumber",
                table: "Images",
                type: "INTEGER",
                nullable: false,
                defaultValue: 0ul);

            // This pair of columns forms an optional link to a metadata row and is null when an
            // image has none. A foreign key is not checked while either column is null.
            migrationBuilder.AddColumn<string>(
                name: "MetadataCameraSerialNo",
                table: "Images",
                type: "TEXT",
                nullable: true);

            // This column is nullable, matching the ulong? property MetadataCaptureNumber in the
            // target model.
            migrationBuilder.AddColumn<ulong>(
                name: "MetadataCaptureNumber",
                table: "Images",
                type: "INTEGER",
                nullable: true);

            // Each existing row takes its row id as capture number so no two rows share a pair.
            migrationBuilder.Sql("UPDATE \"Images\" SET \"CaptureNumber\" = rowid;");

            // The key is added only after both columns exist and hold distinct pairs.
            // Images are now identified by serial plus capture number rather than by path.
            migrationBuilder.AddPrimaryKey(
                name: "PK_Images",
                table: "Images",
                columns: new[] { "CameraSerialNo", "CaptureNumber" });

            // The metadata table shares the serial and capture-number key shape with Images, so an
            // image can point at the row that carries the same identity. Only DateTimeOriginal,
            // Model, Lens and Firmware may be null. GpsTimeStampUTC is a DateTime stored as TEXT.
            migrationBuilder.CreateTable(
                name: "ImageMetadataEntity",
                columns: table => new
                {
                    CameraSerialNo = table.Column<string>(type: "TEXT", nullable: false),
                    CaptureNumber = table.Column<ulong>(type: "INTEGER", nullable: false),
                    Width = table.Column<int>(type: "INTEGER", nullable: false),
                    Height = table.Column<int>(type: "INTEGER", nullable: false),
                    Iso = table.Column<int>(type: "INTEGER", nullable: false),
                    PixelSizeUm = table.Column<double>(type: "REAL", nullable: false),
                    FocalLength = table.Column<double>(type: "REAL", nullable: false),
                    Aperture = table.Column<double>(type: "REAL", nullable: false),
                    DateTimeOriginal = table.Column<string>(type: "TEXT", nullable: true),
                    Model = table.Column<string>(type: "TEXT", nullable: true),
                    ShutterSpeed = table.Column<double>(type: "REAL", nullable: false),
                    ExposureBias = table.Column<double>(type: "REAL", nullable: false),
                    ImageFrameTemperature = table.Column<double>(type: "REAL", nullable: false),
                    ShutterTemperature = table.Column<double>(type: "REAL", nullable: false),
                    BlackFrameTemperature = table.Column<double>(type: "REAL", nullable: false),
                    ImageFrameTempStart = table.Column<double>(type: "REAL", nullable: false),
                    CaptureTimeStamp = table.Column<uint>(type: "INTEGER", nullable: false),
                    GpsTimeStampUTC = table.Column<DateTime>(type: "TEXT", nullable: false),
                    Yaw = table.Column<double>(type: "REAL", nullable: false),
                    Orientation = table.Column<int>(type: "INTEGER", nullable: false),
                    BlackTimeStamp = table.Column<uint>(type: "INTEGER", nullable: false),
                    GpsEventId = table.Column<uint>(type: "INTEGER", nullable: false),
                    Pitch = table.Column<double>(type: "REAL", nullable: false),
                    Roll = table.Column<double>(type: "REAL", nullable: false),
                    Latitude = table.Column<double>(type: "REAL", nullable: false),
                    Longitude = table.Column<double>(type: "REAL", nullable: false),
                    Altitude = table.Column<double>(type: "REAL", nullable: false),
                    Lens = table.Column<string>(type: "TEXT", nullable: true),
                    Firmware = table.Column<string>(type: "TEXT", nullable: true)
                },
                constraints: table =>
                {
                    // The key column order matches the Images key and the principal columns that
                    // the foreign key below names.
                    table.PrimaryKey("PK_ImageMetadataEntity", x => new { x.CameraSerialNo, x.CaptureNumber });
                });

            // The non-unique index on the link columns serves lookups from an image to its
            // metadata and lets many images share one metadata row.
            migrationBuilder.CreateIndex(
                name: "IX_Images_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images",
                columns: new[] { "MetadataCameraSerialNo", "MetadataCaptureNumber" });

            // This step must come after CreateTable because the principal table has to exist. No
            // onDelete is given, so the builder's default referential action applies.
            migrationBuilder.AddForeignKey(
                name: "FK_Images_ImageMetadataEntity_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images",
                columns: new[] { "MetadataCameraSerialNo", "MetadataCaptureNumber" },
                principalTable: "ImageMetadataEntity",
                principalColumns: new[] { "CameraSerialNo", "CaptureNumber" });
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // The foreign key is removed first because it references the table that is dropped
            // next.
            migrationBuilder.DropForeignKey(
                name: "FK_Images_ImageMetadataEntity_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images");

            // All full metadata rows are lost at this step.
            migrationBuilder.DropTable(
                name: "ImageMetadataEntity");

            // The composite key is removed before its columns are dropped.
            migrationBuilder.DropPrimaryKey(
                name: "PK_Images",
                table: "Images");

            // The index is removed before the columns it covers are dropped.
            migrationBuilder.DropIndex(
                name: "IX_Images_MetadataCameraSerialNo_MetadataCaptureNumber",
                table: "Images");

            // Dropping this column discards the serials stored by Up.
            migrationBuilder.DropColumn(
                name: "CameraSerialNo",
                table: "Images");

            // Dropping this column discards the capture numbers, including those filled from
            // rowid.
            migrationBuilder.DropColumn(
                name: "CaptureNumber",
                table: "Images");

            // These link columns go away together with the relationship they carried.
            migrationBuilder.DropColumn(
                name: "MetadataCameraSerialNo",
                table: "Images");

            // This is the last of the four columns added by Up.
            migrationBuilder.DropColumn(
                name: "MetadataCaptureNumber",
                table: "Images");

            // Restoring the path key succeeds only if every remaining RawPath value is distinct.
            migrationBuilder.AddPrimaryKey(
                name: "PK_Images",
                table: "Images",
                column: "RawPath");

            // The old table comes back with just Width and Height and no key, and its former rows
            // are not restored.
            migrationBuilder.CreateTable(
                name: "ImageMetadataDataEntity",
                columns: table => new
                {
                    Width = table.Column<int>(type: "INTEGER", nullable: false),
                    Height = table.Column<int>(type: "INTEGER", nullable: false)
                },
                constraints: table =>
                {
                });
        }

        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            modelBuilder.HasAnnotation("ProductVersion", "7.0.8");

            // This block describes the Images entity as it stands once Up has run. CustomTag and
            // RawPath are untouched by Up but appear here as part of the full shape.
            modelBuilder.Entity("InSight.Database.ImageDataEntity", b =>
                {
                    // Key part one. It is a non-null TEXT column in the table, since Up added it
                    // with nullable false.
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT");

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    b.Property<string>("MetadataCameraSerialNo")
                        .HasColumnType("TEXT");

                    // This property is ulong? so that an image without metadata can leave the link
                    // empty.
                    b.Property<ulong?>("MetadataCaptureNumber")
                        .HasColumnType("INTEGER");

                    // RawPath is still required and stays in the table, but it no longer serves as
                    // the key.
                    b.Property<string>("RawPath")
                        .IsRequired()
                        .HasColumnType("TEXT");

                    // The key matches the PK_Images key that Up adds.
                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    // This entry corresponds to the index that Up creates on the link columns.
                    b.HasIndex("MetadataCameraSerialNo", "MetadataCaptureNumber");

                    // Passing a null schema maps the entity to Images in the default schema.
                    b.ToTable("Images", (string)null);
                });

            // This block describes the metadata entity. Its properties and column types mirror the
            // CreateTable call in Up.
            modelBuilder.Entity("InSight.Database.ImageMetadataEntity", b =>
                {
                    // Column orders 1 and 2 place the key columns first when the table is built,
                    // which is how CreateTable lists them.
                    b.Property<string>("CameraSerialNo")
                        .HasColumnType("TEXT")
                        .HasColumnOrder(1);

                    b.Property<ulong>("CaptureNumber")
                        .HasColumnType("INTEGER")
                        .HasColumnOrder(2);

                    // The remaining properties follow alphabetically, and each has the same type
                    // and nullability as in CreateTable.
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

                    // DateTime values map to TEXT columns, matching the GpsTimeStampUTC column
                    // created in Up.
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

                    // This key has the same shape as the Images key, which the foreign key relies
                    // on.
                    b.HasKey("CameraSerialNo", "CaptureNumber");

                    // The table name matches the principal table named in AddForeignKey.
                    b.ToTable("ImageMetadataEntity");
                });

            // The relationship is configured in a separate block so that both entities are already
            // defined when it refers to them.
            modelBuilder.Entity("InSight.Database.ImageDataEntity", b =>
                {
                    // WithMany without a collection means many images may point to one metadata
                    // row, with no navigation back. The link columns serve as the foreign key.
                    b.HasOne("InSight.Database.ImageMetadataEntity", "Metadata")
                        .WithMany()
                        .HasForeignKey("MetadataCameraSerialNo", "MetadataCaptureNumber");

                    // This exposes the linked metadata row as the Metadata navigation on the image
                    // entity.
                    b.Navigation("Metadata");
                });
        }
    }
}
