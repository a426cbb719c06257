using System;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace InSight.Migrations
{
    public partial class DateNow : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // In SQLite, date('now') yields a UTC date-only text such as YYYY-MM-DD with no time
            // part. Rows inserted without Created get that default.
            migrationBuilder.AlterColumn<DateTime>(
                name: "Created",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValueSql: "date('now')",
                oldClrType: typeof(DateTime),
                oldType: "TEXT",
                oldDefaultValueSql: "getdate()");
        }

        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Reverting restores the previous default SQL, and Down in DatabasePathCreatedProperty
            // assumes that state.
            migrationBuilder.AlterColumn<DateTime>(
                name: "Created",
                table: "DatabasePaths",
                type: "TEXT",
                nullable: false,
                defaultValueSql: "getdate()",
                oldClrType: typeof(DateTime),
                oldType: "TEXT",
                oldDefaultValueSql: "date('now')");
        }
    }
}
