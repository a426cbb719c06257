/*
 * Runs the capture-to-database path end to end against a simulated camera. Capture triggers one
 * exposure and writes the raw bytes to disk. ImageOf turns that file into ImageData, which the
 * project database tests store and read back through fresh contexts. A separate test migrates an
 * older schema forward, and another round-trips a recipe's name tokens through JSON. TempFolder
 * gives each test its own directory and deletes it recursively on dispose.
 */
using System.Text.Json;
using InSight.Database;
using InSight.Process;
using InSight.Project;
using InSight.TokenPathBuildingService;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using P1.CameraSdk;

namespace InSight.Program.Tests;

public sealed class TempFolder : IDisposable
{
    /// <summary>
    /// A new uniquely named directory is created per instance at construction, so each test's files
    /// never collide.
    /// </summary>
    public string Path { get; } = Directory.CreateTempSubdirectory("insight-program-").FullName;

    public void Dispose() => Directory.Delete(Path, true);
}

/// <summary>The tests that capture share the one simulated camera, so they run one at a time.</summary>
[Collection("Simulated camera")]
public class ProjectTests
{
    /// <summary>A raw image from the (simulated) camera, written as the program's receiver thread writes it.</summary>
    internal static string Capture(string folder, string serial = "SIM0001")
    {
        // The camera is opened by serial number with the target folder, and it is disposed with
        // the method.
        using var camera = P1.CameraSdk.Camera.OpenUsbCamera(serial, folder);
        camera.Subscriptions.FullImages.Subscribe();
        // The listener is created before TriggerCapture, so the image-ready event cannot fire
        // before anyone is waiting for it.
        using var listener = new Listener(camera, EventType.CameraImageReady);
        camera.TriggerCapture();
        // A null notification, or one without a full image, becomes a TimeoutException rather than
        // a null reference further down.
        using var image = listener.WaitForNotification(10000)?.FullImage ?? throw new TimeoutException("No image");
        string path = System.IO.Path.Combine(folder, image.FileName);
        File.WriteAllBytes(path, image.Data.ToArray());
        return path;
    }

    internal static ImageData ImageOf(string raw)
    {
        // The factory's message is passed as the assertion text, so a rejected raw file reports
        // why it failed.
        Assert.True(new ImageDataFactory().TryCreateImageData(raw, out var image, out var message), message);
        return image;
    }

    [Fact]
    public void ANewProjectDatabaseIsMigratedAndKeepsImagesWithTheirMetadata()
    {
        using var folder = new TempFolder();
        var project = Directory.CreateDirectory(System.IO.Path.Combine(folder.Path, "Project")).FullName;
        var image = ImageOf(Capture(folder.Path));
        // The stored path is set to just the file name, so the test has a fixed value to compare
        // after the round trip.
        image.RelativeRawPath = System.IO.Path.GetFileName(image.AbsoluteRawPath);

        var factory = new ProjectDataDbContextFactory();
        using (var db = factory.CreateDbContext([project]))
        {
            // The test expects the factory to bring a brand-new database fully up to date, leaving
            // no pending migrations.
            Assert.Empty(db.Database.GetPendingMigrations());
            db.Images.Add(image);
            db.DatabasePaths.Add(new DatabasePathContainer { DatabasePath = project, Created = DateTime.Now });
            db.SaveChanges();
        }

        // A second context reads from disk, not from the first context's tracked entities, so the
        // comparisons check what was actually persisted.
        using (var db = factory.CreateDbContext([project]))
        {
            // Include loads the related MetaData row in the same query, and Single fails unless
            // exactly one image was saved.
            var stored = db.Images.Include(i => i.MetaData).Single();
            Assert.Equal((image.CameraSerialNo, image.CaptureNumber), (stored.CameraSerialNo, stored.CaptureNumber));
            Assert.Equal(image.RelativeRawPath, stored.RelativeRawPath);
            Assert.Equal(image.MetaData.Iso, stored.MetaData.Iso);
            Assert.Equal(image.MetaData.Lens, stored.MetaData.Lens);
            Assert.Equal(image.MetaData.GpsTimeStampUTC, stored.MetaData.GpsTimeStampUTC);
            Assert.Equal(project, db.DatabasePaths.Single().DatabasePath);
        }
    }

    [Fact]
    public void AnOlderProjectDatabaseKeepsItsStoredPathWhenMigrated()
    {
        using var folder = new TempFolder();
        using (var db = new ProjectDataDbContext(folder.Path))
        {
            // A database last written when the path table was still called ProjectData.
            db.GetService<IMigrator>().Migrate("20240605133907_addedProjectDataTable");
            db.Database.ExecuteSqlRaw("INSERT INTO \"ProjectData\" (\"DatabasePath\") VALUES ('Survey')");
            // The full migration must carry the row inserted into the old table over to the table
            // now read as DatabasePaths.
            db.Database.Migrate();
        }

        using (var db = new ProjectDataDbContext(folder.Path))
        {
            Assert.Equal("Survey", db.DatabasePaths.Single().DatabasePath);
        }
    }

    [Fact]
    public void ARecipesNameTokensSurviveItsFileAndNameTheOutput()
    {
        using var folder = new TempFolder();
        var image = ImageOf(Capture(folder.Path));
        var recipe = new ProcessRecipe { Name = "Survey" };
        // Blocks are given as a JSON array of token texts; "[Counter]=0007" sets the counter
        // token's starting value.
        recipe.FolderNameService.DeserializeBlocks("""["[Custom Tag]"]""");
        recipe.FileNameService.DeserializeBlocks("""["[Img Name]", "_", "[Counter]=0007"]""");

        // Serialising the recipe and reading it back checks that the blocks survive the recipe's
        // own JSON form.
        var saved = JsonSerializer.Deserialize<ProcessRecipe>(JsonSerializer.Serialize(recipe));
        var first = new FileNameParamsImpl(image);

        Assert.Equal("Survey", saved.Name);
        Assert.Equal(image.CustomTag, saved.FolderNameService.GetResolvedString(first));
        var name = System.IO.Path.GetFileNameWithoutExtension(image.AbsoluteRawPath);
        Assert.Equal(name + "_0007", saved.FileNameService.GetResolvedString(first));
        // Resolving the same image twice moves the counter on by one, from 0007 to 0008.
        Assert.Equal(name + "_0008", saved.FileNameService.GetResolvedString(first));
    }
}
