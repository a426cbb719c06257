/*
 * Adds the key constraints for a table built with a create-table builder, using the given image
 * key columns as both its primary key and a foreign key into Images.
 */
using System;
using System.Linq.Expressions;
using InSight.Database;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore.Migrations.Operations.Builders;

namespace InSight.Migrations;

[DbContext(typeof(ProjectDataDbContext))]
[Migration("20240604074255_UpdatedEntitiesNames")]
public partial class UpdatedEntitiesNames : Migration
{
    /// <summary>
    /// The imageKey selector should pick two columns, matching CameraSerialNo and CaptureNumber in
    /// order, because the foreign key pairs them with the Images columns by position.
    /// </summary>
    private static void ImageMetadataEntityConstraints<TColumns>(CreateTableBuilder<TColumns> table, Expression<Func<TColumns, object>> imageKey)
    {
        table.PrimaryKey("PK_ImageMetadataEntity", imageKey);
        // Because the primary key is also the foreign key, each metadata row matches at most one
        // image, and deleting an image row deletes its metadata row.
        table.ForeignKey(
            "FK_ImageMetadataEntity_Images_CameraSerialNo_CaptureNumber",
            imageKey,
            "Images",
            new[] { "CameraSerialNo", "CaptureNumber" },
            onDelete: ReferentialAction.Cascade);
    }
}
