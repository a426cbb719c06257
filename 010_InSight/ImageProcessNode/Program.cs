using System.Text.Json;
using P1.ImageSdk;

namespace ImageProcessNode;

/// <summary>
/// The worker: converts one raw image by its ProcessNodeParameters (the only argument) and writes
/// it as JPEG or TIFF. The exit code tells the outcome: 0 done, 1 invalid parameters, 2 no input
/// file, 3 no output file, 4 no convert config, 5 no file type, 6 invalid file type, 7 input file
/// not found, 8 output file exists, 9 the image SDK failed.
/// </summary>
public static class Program
{
    public static int Main(string[] args)
    {
        ProcessNodeParameters job;
        try
        {
            job = args.Length == 1 ? ProcessNodeParameters.Deserialize(args[0]) : null;
        }
        catch (JsonException)
        {
            job = null;
        }
        if (job == null) return 1;
        if (string.IsNullOrEmpty(job.InputFile)) return 2;
        if (string.IsNullOrEmpty(job.OutputFile)) return 3;
        if (string.IsNullOrEmpty(job.ConvertConfigSerialized)) return 4;
        if (string.IsNullOrEmpty(job.FileType)) return 5;
        bool jpeg = job.FileType.Equals("JPG", StringComparison.OrdinalIgnoreCase);
        if (!jpeg && !job.FileType.Equals("TIF", StringComparison.OrdinalIgnoreCase)) return 6;
        if (!File.Exists(job.InputFile)) return 7;
        if (File.Exists(job.OutputFile) && !job.Overwrite) return 8;

        try
        {
            Console.WriteLine($"Processing {job.InputFile} -> {job.OutputFile}");
            using var image = new RawImage(job.InputFile);
            var config = ConvertConfig.Deserialize(job.ConvertConfigSerialized);
            config.SetOutputFormat(!jpeg && job.TiffOutputFormat == 1 ? BitmapFormat.RGB48 : BitmapFormat.RGB24);
            double focalLength = 0;
            using var output = image.Convert(config, ref focalLength);
            if (jpeg)
            {
                var jpegConfig = new JpegConfig { quality = job.JpegQuality };
                if (job.JpegOverwriteFocalLength)
                    jpegConfig.commonConfig.overWriteOutputFocalLength = focalLength;
                jpegConfig.commonConfig.includeMetricCalibration = job.JpegIncludeMetricCalibration;
                jpegConfig.commonConfig.includeDistortionParameters = job.JpegIncludeDistortionParameters == 1 ? DistortionParamType.Pix4d : DistortionParamType.None;
                image.WriteAsJpeg(job.OutputFile, output, jpegConfig);
            }
            else
            {
                image.WriteAsTiff(job.OutputFile, output, new TiffConfig());
            }
            Console.WriteLine("Done");
            return 0;
        }
        catch (Exception ex)
        {
            Console.WriteLine($"Image SDK failed: {ex.Message}");
            return 9;
        }
    }
}
