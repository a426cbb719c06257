/*
 * Schema migration that swaps one image metadata table for another: Up drops ImageMetadataEntity
 * and creates ImageMetaData, which holds per-capture camera, exposure, temperature, GPS and
 * attitude values, and Down drops ImageMetaData and recreates ImageMetadataEntity with its bounds,
 * projection and band columns. Each direction drops and creates rather than renames, so whichever
 * table is removed loses its rows, and running Up and then Down leaves an empty
 * ImageMetadataEntity. Column types are given as TEXT, INTEGER and REAL, so DateTime values are
 * stored as text and the ulong, uint and int fields share the INTEGER type. The migration runner
 * calls Up when applying this step and Down when reverting it.
 */
using System;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore.Migrations.Operations.Builders;
using InSight.Database;

#nullable disable

namespace InSight.Migrations
{
    public partial class UpdatedEntitiesNames : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // The metadata table takes the name of its entity; its rows are not carried over.
            migrationBuilder.DropTable(
                name: "ImageMetadataEntity");

            // The new table is keyed by capture: CameraSerialNo and CaptureNumber, both
            // non-nullable, are passed to ImageMetadataEntityConstraints through an anonymous-type
            // selector, together with the table builder. Only DateTimeOriginal, Firmware, Lens and
            // Model accept null, while every numeric column and GpsTimeStampUTC is required, so
            // each insert must supply all of them. For example, capture 42 from camera serial S1
            // is identified by the pair (S1, 42), and the serial alone does not identify it
            // because one camera produces many captures.
            migrationBuilder.CreateTable(
                name: "ImageMetaData",
                columns: table => new
                {
                    CameraSerialNo = table.Column<string>(type: "TEXT", nullable: false),
                    CaptureNumber = table.Column<ulong>(type: "INTEGER", nullable: false),
                    Altitude = table.Column<double>(type: "REAL", nullable: false),
                    Aperture = table.Column<double>(type: "REAL", nullable: false),
                    BlackFrameTemperature = table.Column<double>(type: "REAL", nullable: false),
                    BlackTimeStamp = table.Column<uint>(type: "INTEGER", nullable: false),
                    CaptureTimeStamp = table.Column<uint>(type: "INTEGER", nullable: false),
                    DateTimeOriginal = table.Column<string>(type: "TEXT", nullable: true),
                    ExposureBias = table.Column<double>(type: "REAL", nullable: false),
                    Firmware = table.Column<string>(type: "TEXT", nullable: true),
                    FocalLength = table.Column<double>(type: "REAL", nullable: false),
                    GpsEventId = table.Column<uint>(type: "INTEGER", nullable: false),
                    GpsTimeStampUTC = table.Column<DateTime>(type: "TEXT", nullable: false),
                    Height = table.Column<int>(type: "INTEGER", nullable: false),
                    ImageFrameTempStart = table.Column<double>(type: "REAL", nullable: false),
                    ImageFrameTemperature = table.Column<double>(type: "REAL", nullable: false),
                    Iso = table.Column<int>(type: "INTEGER", nullable: false),
                    Latitude = table.Column<double>(type: "REAL", nullable: false),
                    Lens = table.Column<string>(type: "TEXT", nullable: true),
                    Longitude = table.Column<double>(type: "REAL", nullable: false),
                    Model = table.Column<string>(type: "TEXT", nullable: true),
                    Orientation = table.Column<int>(type: "INTEGER", nullable: false),
                    Pitch = table.Column<double>(type: "REAL", nullable: false),
                    PixelSizeUm = table.Column<double>(type: "REAL", nullable: false),
                    Roll = table.Column<double>(type: "REAL", nullable: false),
                    ShutterSpeed = table.Column<double>(type: "REAL", nullable: false),
                    ShutterTemperature = table.Column<double>(type: "REAL", nullable: false),
                    Width = table.Column<int>(type: "INTEGER", nullable: false),
                    Yaw = table.Column<double>(type: "REAL", nullable: false),
                },
                constraints: table => ImageMetadataEntityConstraints(table, x => new { x.CameraSerialNo, x.CaptureNumber }));
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Dropping ImageMetaData before recreating the old table mirrors Up in reverse;
            // capture rows written since Up ran are discarded rather than copied back, so
            // reverting this step loses that data.
            migrationBuilder.DropTable(
                name: "ImageMetaData");

            // Restores the earlier column set, with Id as a required TEXT column alongside the
            // bounds, corner, projection, band, color and statistics columns, and passes no
            // constraints callback, unlike the CreateTable in Up. Only Filename, Format, Type and
            // Bands accept null here, and the table comes back with no rows.
            migrationBuilder.CreateTable(
                name: "ImageMetadataEntity",
                columns: table => new
                {
                    Id = table.Column<string>(type: "TEXT", nullable: false),
                    SpatialReference = table.Column<ulong>(type: "INTEGER", nullable: false),
                    BoundMinX = table.Column<double>(type: "REAL", nullable: false),
                    BoundMinY = table.Column<double>(type: "REAL", nullable: false),
                    BoundMaxX = table.Column<double>(type: "REAL", nullable: false),
                    CornerTLX = table.Column<uint>(type: "INTEGER", nullable: false),
                    CornerTLY = table.Column<uint>(type: "INTEGER", nullable: false),
                    Filename = table.Column<string>(type: "TEXT", nullable: true),
                    FilePath = table.Column<double>(type: "REAL", nullable: false),
                    Format = table.Column<string>(type: "TEXT", nullable: true),
                    PixelSize = table.Column<double>(type: "REAL", nullable: false),
                    Acquisition = table.Column<uint>(type: "INTEGER", nullable: false),
                    CreationTime = table.Column<DateTime>(type: "TEXT", nullable: false),
                    Pyramid = table.Column<int>(type: "INTEGER", nullable: false),
                    ProjectionWKT = table.Column<double>(type: "REAL", nullable: false),
                    Description = table.Column<double>(type: "REAL", nullable: false),
                    GeoTransform = table.Column<int>(type: "INTEGER", nullable: false),
                    Unit = table.Column<double>(type: "REAL", nullable: false),
                    Type = table.Column<string>(type: "TEXT", nullable: true),
                    SpectralRange = table.Column<double>(type: "REAL", nullable: false),
                    Bands = table.Column<string>(type: "TEXT", nullable: true),
                    UniqueValues = table.Column<int>(type: "INTEGER", nullable: false),
                    IndexedColors = table.Column<double>(type: "REAL", nullable: false),
                    Colors = table.Column<double>(type: "REAL", nullable: false),
                    Statistics = table.Column<double>(type: "REAL", nullable: false),
                    MapXForX = table.Column<double>(type: "REAL", nullable: false),
                    MapXForY = table.Column<double>(type: "REAL", nullable: false),
                    MapYForX = table.Column<int>(type: "INTEGER", nullable: false),
                    MapYForY = table.Column<double>(type: "REAL", nullable: false)
                });
        }
    }
}
