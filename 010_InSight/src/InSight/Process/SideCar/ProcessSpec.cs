/*
 * Holds the processing instructions read from one image's JSON sidecar. These are a type, the file
 * names and ids of up to two RGB captures and one NIR capture, and a serialized convert
 * configuration. Reading and writing go through the custom JSON converter attached to the class.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using P1Infrastructure.Logging;

namespace InSight.Process.SideCar
{
  [JsonConverter(typeof(ProcessSpecJsonConverter))]
  public class ProcessSpec
  {
    /// <summary>
    /// Analyze accepts only the four named types below; this default is reported as unsupported.
    /// </summary>
    public const string TypeNone = "";
    public const string TypeSingleFile = "SingleFile";
    public const string TypeStitchTwo = "StitchTwo";
    public const string TypeStackTwo = "StackTwo";
    public const string TypeStackThree = "StackThree";

    public string Nir0FileName { get; set; } = string.Empty;
    public string RGB0FileName { get; set; } = string.Empty;
    public string RGB1FileName { get; set; } = string.Empty;
    public string Nir0ImageId { get; set; } = string.Empty;
    public string RGB0ImageId { get; set; } = string.Empty;
    public string RGB1ImageId { get; set; } = string.Empty;

    public ProcessSpec()
    {
      this.Type = TypeNone;
      this.Format = 1;
      ConvertConfigSerialized = string.Empty;
    }

    public string Serialize() => JsonSerializer.Serialize(this);

    /// <summary>
    /// A parse error is logged and turns into null, so callers test the result for null instead of
    /// catching exceptions.
    /// </summary>
    public static ProcessSpec? Deserialize(string value)
    {
      try
      {
        return JsonSerializer.Deserialize<ProcessSpec>(value);
      }
      catch (Exception e)
      {
        Logger.LogWarning("Cannot deserialize ProcessSpec. Exception: " + e.Message);
        return null;
      }
    }


    public string Type { get; set; }
    public int Format { get; set; }

    public string ConvertConfigSerialized { get; set; }
  }
}
