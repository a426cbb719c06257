#pragma warning disable CS8981

using System;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Metadata.Builders;
using Microsoft.EntityFrameworkCore.Migrations;

namespace InSight.Migrations;

public partial class UpdatedEntitiesNames : Migration
{
    /// <inheritdoc />
    protected override void BuildTargetModel(ModelBuilder modelBuilder)
    {
        // Proxies annotations record lazy loading on and change-tracking proxies off, so
        // navigations such as MetaData load on first access rather than eagerly.
        modelBuilder
        .HasAnnotation("ProductVersion", "7.0.20").HasAnnotation(
            "Proxies:ChangeTracking",
            false
        ).HasAnnotation("Proxies:CheckEquality", false).HasAnnotation(
            "Proxies:LazyLoading",
            true
        );
        // This snapshot is what later migrations diff against; any edit here must match the model
        // the migration actually produced, or the next generated migration will contain spurious
        // changes.
        modelBuilder.Entity(
            "InSight.Project.ImageData",
            (Action<EntityTypeBuilder>)(b =>
            {
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("CameraSerialNo"),
                    "TEXT"
                );
                // ulong is mapped to SQLite INTEGER, which is a signed 64-bit type; values above
                // long.MaxValue do not fit as plain integers.
                RelationalPropertyBuilderExtensions.HasColumnType<ulong>(
                    b.Property<ulong>("CaptureNumber"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("CustomTag"),
                    "TEXT"
                );
                // RawPath is the only required non-key column on Images; CustomTag and
                // SerializedConvertConfig may be null.
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("RawPath").IsRequired(),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("SerializedConvertConfig"),
                    "TEXT"
                );
                // Composite key: a capture is identified by camera serial plus capture number, so
                // the same capture number may repeat across cameras but not within one.
                b.HasKey([
                    "CameraSerialNo",
                    "CaptureNumber"
                ]);
                RelationalEntityTypeBuilderExtensions.ToTable(
                    b,
                    "Images",
                    (string)null
                );
            })
        );
        modelBuilder.Entity(
            "InSight.Project.ImageMetaData",
            (Action<EntityTypeBuilder>)(b =>
            {
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("CameraSerialNo"),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<ulong>(
                    b.Property<ulong>("CaptureNumber"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Altitude"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Aperture"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("BlackFrameTemperature"),
                    "REAL"
                );
                // uint time stamps are stored as INTEGER; the full uint range fits in SQLite's
                // 64-bit integer.
                RelationalPropertyBuilderExtensions.HasColumnType<uint>(
                    b.Property<uint>("BlackTimeStamp"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<uint>(
                    b.Property<uint>("CaptureTimeStamp"),
                    "INTEGER"
                );
                // DateTimeOriginal is kept as a plain string, unlike GpsTimeStampUTC, so no date
                // conversion is applied to it.
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("DateTimeOriginal"),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("ExposureBias"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("Firmware"),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("FocalLength"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<uint>(
                    b.Property<uint>("GpsEventId"),
                    "INTEGER"
                );
                // DateTime is stored as TEXT, so ordering and comparisons in SQL depend on the
                // text format rather than a numeric time value.
                RelationalPropertyBuilderExtensions.HasColumnType<DateTime>(
                    b.Property<DateTime>("GpsTimeStampUTC"),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<int>(
                    b.Property<int>("Height"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("ImageFrameTempStart"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("ImageFrameTemperature"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<int>(
                    b.Property<int>("Iso"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Latitude"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("Lens"),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Longitude"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<string>(
                    b.Property<string>("Model"),
                    "TEXT"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<int>(
                    b.Property<int>("Orientation"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Pitch"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("PixelSizeUm"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Roll"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("ShutterSpeed"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("ShutterTemperature"),
                    "REAL"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<int>(
                    b.Property<int>("Width"),
                    "INTEGER"
                );
                RelationalPropertyBuilderExtensions.HasColumnType<double>(
                    b.Property<double>("Yaw"),
                    "REAL"
                );
                b.HasKey([
                    "CameraSerialNo",
                    "CaptureNumber"
                ]);
                // Unlike Images, no schema argument is passed here; both tables use the default
                // schema.
                RelationalEntityTypeBuilderExtensions.ToTable(
                    b,
                    "ImageMetaData"
                );
            })
        );
        // ImageMetaData is the dependent side: its CameraSerialNo and CaptureNumber are both its
        // primary key and the foreign key to Images, so each metadata row shares the exact key of
        // one image and there can be at most one per image.
        modelBuilder.Entity("InSight.Project.ImageMetaData", (Action<EntityTypeBuilder>)
            (b => b.HasOne("InSight.Project.ImageData", 
                (string)null).WithOne("MetaData").HasForeignKey("InSight.Project.ImageMetaData",
                    "CameraSerialNo", "CaptureNumber").OnDelete(DeleteBehavior.Cascade).
                IsRequired()));
        // Declares MetaData as the navigation from ImageData back to its one-to-one metadata row
        // configured above.
        modelBuilder.Entity("InSight.Project.ImageData", (Action<EntityTypeBuilder>)(b => b.Navigation("MetaData")));
    }

}
