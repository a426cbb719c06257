/*
 * Creates the Images table, keyed by a required RawPath text column with an optional CustomTag
 * text column, and drops it on rollback.
 */
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    /// <inheritdoc />
    public partial class InitialCreate : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // RawPath is non-nullable because it is the key; CustomTag may be left empty as NULL.
            migrationBuilder.CreateTable(
                name: "Images",
                columns: table => new
                {
                    RawPath = table.Column<string>(type: "TEXT", nullable: false),
                    CustomTag = table.Column<string>(type: "TEXT", nullable: true)
                },
                constraints: table =>
                {
                    // The key is named PK_Images, so each RawPath value can appear in only one
                    // row.
                    table.PrimaryKey("PK_Images", x => x.RawPath);
                });
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropTable(
                name: "Images");
        }
    }
}
