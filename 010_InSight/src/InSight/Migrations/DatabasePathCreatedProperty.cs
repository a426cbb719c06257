using System;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    public partial class DatabasePathCreatedProperty : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Added is dropped rather than renamed, so its stored values are lost and do not carry
            // over into Created.
            migrationBuilder.DropColumn(
                name: "Added",
                table: "DatabasePaths");

            // Existing rows take the constant default when the column is added, since the column is
            // non-nullable.
            migrationBuilder.AddColumn<DateTime>(
                name: "Created",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValue: DateTime.MinValue);
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropColumn(
                name: "Created",
                table: "DatabasePaths");

            // Rows restored by Down get the fixed timestamp again, not their earlier values.
            migrationBuilder.AddColumn<DateTime>(
                name: "Added",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValue: new DateTime(2024, 6, 5, 17, 25, 59, 285, DateTimeKind.Local).AddTicks(2553));
        }
    }
}
