/*
 * Replaces DatabasePaths.Added with a Created column whose model default is database SQL rather
 * than a fixed literal; Down swaps them back.
 */
using System;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    public partial class DatabasePathAddedProperty : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.AddColumn<DateTime>(
                name: "Added",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValue: new DateTime(2024, 6, 5, 17, 25, 59, 285, DateTimeKind.Local).AddTicks(2553));
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropColumn(
                name: "Added",
                table: "DatabasePaths");
        }
    }
}
