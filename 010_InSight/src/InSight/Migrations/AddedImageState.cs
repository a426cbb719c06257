/*
 * An Entity Framework Core migration for the SQLite project database, with column types TEXT,
 * INTEGER and REAL. Up adds ten columns to Images and four to ImageMetaData. Nullable text columns
 * are left null on existing rows. Each non-null column has a default so that existing rows can be
 * filled: false, 0, 0.0 or DateTime.MinValue. Down drops the same fourteen columns, so its two
 * lists must name exactly what Up adds.
 */
using System;
using InSight.Database;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    /// <summary>
    /// Adds the columns the model maps but no earlier migration creates: the image state on Images
    /// (adjustments, visibility, selection, quality, processing outcome) and the GPS week and extra fields on
    /// ImageMetaData. Existing rows get the values a new image starts with.
    /// </summary>
    [DbContext(typeof(ProjectDataDbContext))]
    [Migration("20240606090000_AddedImageState")]
    public partial class AddedImageState : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Nullable with no default, so existing images get null here.
            migrationBuilder.AddColumn<string>(name: "SerializedConvertConfig", table: "Images", type: "TEXT", nullable: true);
            // The bool flags are stored as INTEGER, so existing rows get 0 (false).
            migrationBuilder.AddColumn<bool>(name: "IsHidden", table: "Images", type: "INTEGER", nullable: false, defaultValue: false);
            migrationBuilder.AddColumn<bool>(name: "IsSelected", table: "Images", type: "INTEGER", nullable: false, defaultValue: false);
            migrationBuilder.AddColumn<int>(name: "Quality", table: "Images", type: "INTEGER", nullable: false, defaultValue: 0);
            migrationBuilder.AddColumn<bool>(name: "IsProcessed", table: "Images", type: "INTEGER", nullable: false, defaultValue: false);
            migrationBuilder.AddColumn<bool>(name: "FailedProcessing", table: "Images", type: "INTEGER", nullable: false, defaultValue: false);
            migrationBuilder.AddColumn<string>(name: "LastProcessRecipe", table: "Images", type: "TEXT", nullable: true);
            migrationBuilder.AddColumn<string>(name: "LastProcessFilePath", table: "Images", type: "TEXT", nullable: true);
            // The date is stored as TEXT and cannot be null, so existing rows get
            // DateTime.MinValue.
            migrationBuilder.AddColumn<DateTime>(name: "LastProcessDateTime", table: "Images", type: "TEXT", nullable: false, defaultValue: DateTime.MinValue);
            migrationBuilder.AddColumn<string>(name: "ErrorMessage", table: "Images", type: "TEXT", nullable: true);

            migrationBuilder.AddColumn<string>(name: "UniqueId", table: "ImageMetaData", type: "TEXT", nullable: true);
            // The unsigned week number is stored as INTEGER, with default 0.
            migrationBuilder.AddColumn<uint>(name: "GpsWeek", table: "ImageMetaData", type: "INTEGER", nullable: false, defaultValue: 0u);
            migrationBuilder.AddColumn<double>(name: "GpsWeekSeconds", table: "ImageMetaData", type: "REAL", nullable: false, defaultValue: 0.0);
            migrationBuilder.AddColumn<string>(name: "CustomInformation", table: "ImageMetaData", type: "TEXT", nullable: true);
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Must list the same ten Images columns that Up adds.
            foreach (var column in new[] { "SerializedConvertConfig", "IsHidden", "IsSelected", "Quality", "IsProcessed", "FailedProcessing", "LastProcessRecipe", "LastProcessFilePath", "LastProcessDateTime", "ErrorMessage" })
                migrationBuilder.DropColumn(name: column, table: "Images");
            // Must list the same four ImageMetaData columns that Up adds.
            foreach (var column in new[] { "UniqueId", "GpsWeek", "GpsWeekSeconds", "CustomInformation" })
                migrationBuilder.DropColumn(name: column, table: "ImageMetaData");
        }
    }
}
