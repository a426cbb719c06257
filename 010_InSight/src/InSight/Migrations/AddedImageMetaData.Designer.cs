using InSight.Database;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore.Storage.ValueConversion;

#nullable disable

namespace InSight.Migrations
{
    [DbContext(typeof(ProjectDataDbContext))]
    [Migration("20240602115704_AddedImageMetaData")]
    partial class AddedImageMetaData
    {
        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            modelBuilder.HasAnnotation("ProductVersion", "7.0.8");

            modelBuilder.Entity("InSight.Database.ImageDataEntity", b =>
                {
                    b.Property<string>("RawPath")
                        .HasColumnType("TEXT");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    b.HasKey("RawPath");

                    b.ToTable("Images", (string)null);
                });

            modelBuilder.Entity("InSight.Database.ImageMetadataDataEntity", b =>
                {
                    b.Property<int>("Height")
                        .HasColumnType("INTEGER");

                    b.Property<int>("Width")
                        .HasColumnType("INTEGER");

                    b.ToTable("ImageMetadataDataEntity");
                });
#pragma warning restore 612, 618
        }
    }
}
