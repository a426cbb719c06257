/*
 * Adds a table with two required integer columns, Height and Width, and drops it again on
 * rollback.
 */
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    /// <inheritdoc />
    public partial class AddedImageMetaData : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // The constraints callback is empty, so this step declares no primary key for the new
            // table.
            migrationBuilder.CreateTable(
                name: "ImageMetadataDataEntity",
                columns: table => new
                {
                    Height = table.Column<int>(type: "INTEGER", nullable: false),
                    Width = table.Column<int>(type: "INTEGER", nullable: false)
                },
                constraints: table =>
                {
                });
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Rollback removes only this table; the Images table from InitialCreate is left in
            // place.
            migrationBuilder.DropTable(
                name: "ImageMetadataDataEntity");
        }
    }
}
