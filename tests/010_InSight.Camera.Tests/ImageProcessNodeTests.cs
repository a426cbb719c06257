/*
 * Runs the image-processing worker through Program.Main on a raw file captured from a simulated
 * camera. It checks the output files and the exit code each failing job returns. Capture saves the
 * camera image to disk, and Job serializes the parameters the worker takes as its only argument.
 */
using ImageProcessNode;
using P1.CameraSdk;
using P1.ImageSdk;

namespace InSight.Camera.Tests;

public class ImageProcessNodeTests
{
    /// <summary>Takes a picture with the (simulated) camera and saves it as the program's receiver thread does.</summary>
    private static string Capture(string folder)
    {
        using var camera = P1.CameraSdk.Camera.OpenUsbCamera("SIM0001", folder);
        // The full-image subscription and the listener are set up before the trigger, so the
        // listener is already waiting when the image arrives.
        camera.Subscriptions.FullImages.Subscribe();
        using var listener = new Listener(camera, EventType.CameraImageReady);
        camera.TriggerCapture();
        // Waits up to 10000 ms; if no notification comes, the result is null and a
        // TimeoutException is thrown.
        using var image = listener.WaitForNotification(10000)?.FullImage ?? throw new TimeoutException("No image");
        string path = Path.Combine(folder, image.FileName);
        File.WriteAllBytes(path, image.Data.ToArray());
        return path;
    }

    /// <summary>
    /// Exposure 0.5 and JPEG quality 85 stay fixed; only the file type and paths change.
    /// </summary>
    private static ProcessNodeParameters Job(string input, string output, string fileType = "JPG") => new()
    {
        InputFile = input,
        OutputFile = output,
        ConvertConfigSerialized = new ConvertConfig { Exposure = 0.5f }.Serialize(),
        FileType = fileType,
        JpegQuality = 85
    };

    [Fact]
    public void TheWorkerWritesTheProcessedImage()
    {
        using var folder = new TempFolder();
        string raw = Capture(folder.Path);

        // Output goes into a subfolder "out" that does not exist yet.
        int jpeg = Program.Main([Job(raw, folder.File("out/a.jpg")).Serialize()]);
        int tiff = Program.Main([Job(raw, folder.File("out/a.tif"), "TIF").Serialize()]);

        Assert.Equal(0, jpeg);
        Assert.Equal(0, tiff);
        using var written = SixLabors.ImageSharp.Image.Load(folder.File("out/a.jpg"));
        using var source = new RawImage(raw);
        // The JPEG must keep the raw image's width and height.
        Assert.Equal((source.Width, source.Height), (written.Width, written.Height));
        Assert.True(File.Exists(folder.File("out/a.tif")));
    }

    [Fact]
    public void TheWorkerReportsWhatStopsIt()
    {
        using var folder = new TempFolder();
        string raw = Capture(folder.Path);
        File.WriteAllText(folder.File("exists.jpg"), "");

        // Exit codes by case: 1 for text that is not parameters, 6 for PNG, 7 for a missing input,
        // 8 when the output already exists, and 9 for an input that is an empty file rather than
        // raw.
        Assert.Equal(1, Program.Main(["not parameters"]));
        Assert.Equal(6, Program.Main([Job(raw, folder.File("b.png"), "PNG").Serialize()]));
        Assert.Equal(7, Program.Main([Job(folder.File("missing.IIQ"), folder.File("b.jpg")).Serialize()]));
        Assert.Equal(8, Program.Main([Job(raw, folder.File("exists.jpg")).Serialize()]));
        Assert.Equal(9, Program.Main([Job(folder.File("exists.jpg"), folder.File("c.jpg")).Serialize()]));
    }
}
