using System.Text.Json;

namespace ImageProcessNode;

/// <summary>One processing job for the worker: the raw file, the output file and how to convert and write it.</summary>
public class ProcessNodeParameters
{
    public string InputFile { get; set; }
    public string OutputFile { get; set; }
    public string ConvertConfigSerialized { get; set; }
    public bool Overwrite { get; set; }
    /// <summary>"JPG" or "TIF".</summary>
    public string FileType { get; set; }
    public bool JpegOverwriteFocalLength { get; set; }
    /// <summary>1: include the lens distortion parameters (Pix4D form), 0: none.</summary>
    public int JpegIncludeDistortionParameters { get; set; }
    public bool JpegIncludeMetricCalibration { get; set; }
    public int JpegQuality { get; set; } = 90;
    /// <summary>1: 16 bits per channel, 0: 8 bits.</summary>
    public int TiffOutputFormat { get; set; }

    /// <summary>The parameters as one command-line argument.</summary>
    public string Serialize() => JsonSerializer.Serialize(this);

    public static ProcessNodeParameters Deserialize(string text) => JsonSerializer.Deserialize<ProcessNodeParameters>(text);
}
