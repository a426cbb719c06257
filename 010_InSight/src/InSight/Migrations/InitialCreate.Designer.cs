using InSight.Database;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore.Storage.ValueConversion;

#nullable disable

namespace InSight.Migrations
{
    [DbContext(typeof(ProjectDataDbContext))]
    [Migration("20240602113205_InitialCreate")]
    partial class InitialCreate
    {
        /// <inheritdoc />
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            modelBuilder.HasAnnotation("ProductVersion", "7.0.8");

            modelBuilder.Entity("InSight.Database.ProjectDataDbContext+ImageDataEntity", b =>
                {
                    b.Property<string>("RawPath")
                        .HasColumnType("TEXT");

                    b.Property<string>("CustomTag")
                        .HasColumnType("TEXT");

                    b.HasKey("RawPath");

                    b.ToTable("Images", (string)null);
                });
#pragma warning restore 612, 618
        }
    }
}
