/*
 * Reads and writes ProcessRecipe as a flat JSON object with System.Text.Json. Read walks tokens
 * until the closing brace and assigns each known property by name, while names the switch does not
 * list assign nothing. Enum-like settings go through JsonSerializer with the caller's options, and
 * the two token lists are stored as strings handed to the recipe's name services. Write emits the
 * same keys, so a written recipe can be read back.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using InSight.Process;

namespace InSight.JsonConverters;

internal class ProcessRecipeJsonConverter : JsonConverter<ProcessRecipe>
{
    /// <summary>
    /// Holds the format string of the most recent recipe read by this converter instance.
    /// </summary>
    private string _format = "-1";
    private const string FILE_NAME_TOKENS = "FileNameTokens";
    private const string FOLDER_NAME_TOKENS = "FolderNameTokens";

    /// <summary>
    /// The reader must be on the recipe's opening brace; any other token throws.
    /// </summary>
    public override ProcessRecipe Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType != JsonTokenType.StartObject)
        {
            throw new JsonException("bad process recipe json format");
        }
        var recipe = new ProcessRecipe();

        while (reader.Read())
        {
            if (reader.TokenType == JsonTokenType.PropertyName)
            {
                var propertyName = reader.GetString();
                // Moves onto the value so the Get calls below read the value token, not the name.
                reader.Read();

                switch (propertyName)
                {
                    case "Id":
                        // An Id that is not a valid GUID leaves the Id the new recipe already had.
                        if (reader.TryGetGuid(out var id))
                        {
                            recipe.Id = id;
                        }

                        break;
                    case "ProcessRecipeFormat":
                        _format = reader.GetString();
                        recipe.ProcessRecipeFormat = _format;
                        break;
                    case "Name":
                        recipe.Name = reader.GetString();
                        break;
                    case "DestinationRootDirectory":
                        recipe.DestinationRootDirectory = reader.GetString();
                        break;
                    case "OutputFileType":
                        // Deserialize consumes the whole value and leaves the reader on its last
                        // token, so the loop's next Read moves on to the next property.
                        recipe.OutputFileType = JsonSerializer.Deserialize<ProcessRecipe.FileType>(ref reader, options);
                        break;
                    case "OverwriteMode":
                        recipe.OverwriteMode = JsonSerializer.Deserialize<ProcessRecipe.OverwriteModeType>(ref reader, options);
                        break;
                    case "ConvertConfigSerialized":
                        recipe.ConvertConfigSerialized = reader.GetString();
                        break;
                    case "PlaceOutputFilesWithSourceFiles":
                        recipe.PlaceOutputFilesWithSourceFiles = reader.GetBoolean();
                        break;
                    case "JpegQuality":
                        // Out-of-range qualities are pulled into 0 to 100, e.g. 150 becomes 100
                        // and -5 becomes 0.
                        recipe.JpegQuality = Math.Clamp(reader.GetInt32(), 0, 100);
                        break;
                    case "JpegIncludeMetricCalibration":
                        recipe.JpegIncludeMetricCalibration = reader.GetBoolean();
                        break;
                    case "JpegOverwriteFocalLength":
                        recipe.JpegOverwriteFocalLength = reader.GetBoolean();
                        break;
                    case "UseExternalCalibration":
                        recipe.UseExternalCalibration = reader.GetBoolean();
                        break;
                    // The JSON key JpegDistortionType is stored in
                    // JpegIncludeDistortionParameters; Write uses the same pairing.
                    case "JpegDistortionType":
                        recipe.JpegIncludeDistortionParameters = JsonSerializer.Deserialize<ProcessRecipe.JpegDistortionType>(ref reader, options);
                        break;
                    case "OutputFormat":
                        recipe.OutputFormat = JsonSerializer.Deserialize<ProcessRecipe.OutputFormatType>(ref reader, options);
                        break;
                    // The token list is a string that the service parses with DeserializeBlocks.
                    case FILE_NAME_TOKENS:
                        recipe.FileNameService.DeserializeBlocks(reader.GetString());
                        break;
                    case FOLDER_NAME_TOKENS:
                        recipe.FolderNameService.DeserializeBlocks(reader.GetString());
                        break;
                }

                continue;
            }

            // Returning while on the closing brace leaves the reader where System.Text.Json
            // expects a converter to stop.
            if (reader.TokenType == JsonTokenType.EndObject)
            {
                return recipe;
            }
        }

        // Running out of tokens before the closing brace is treated as malformed input.
        throw new JsonException("couldn't load geo comment");
    }

    /// <summary>
    /// Writes every setting, with the Id as a GUID string; enums go through JsonSerializer so the
    /// options' enum handling applies both ways.
    /// </summary>
    public override void Write(Utf8JsonWriter writer, ProcessRecipe value, JsonSerializerOptions options)
    {
        writer.WriteStartObject();

        writer.WriteString("Id", value.Id);
        writer.WriteString("ProcessRecipeFormat", value.ProcessRecipeFormat);
        writer.WriteString("Name", value.Name);
        writer.WriteString("DestinationRootDirectory", value.DestinationRootDirectory);

        writer.WritePropertyName("OutputFileType");
        JsonSerializer.Serialize(writer, value.OutputFileType, options);

        writer.WritePropertyName("OverwriteMode");
        JsonSerializer.Serialize(writer, value.OverwriteMode, options);

        writer.WriteString("ConvertConfigSerialized", value.ConvertConfigSerialized);
        writer.WriteBoolean("PlaceOutputFilesWithSourceFiles", value.PlaceOutputFilesWithSourceFiles);
        writer.WriteNumber("JpegQuality", value.JpegQuality);
        writer.WriteBoolean("JpegIncludeMetricCalibration", value.JpegIncludeMetricCalibration);
        writer.WriteBoolean("JpegOverwriteFocalLength", value.JpegOverwriteFocalLength);

        writer.WritePropertyName("JpegDistortionType");
        JsonSerializer.Serialize(writer, value.JpegIncludeDistortionParameters, options);

        writer.WritePropertyName("OutputFormat");
        JsonSerializer.Serialize(writer, value.OutputFormat, options);

        writer.WriteBoolean("UseExternalCalibration", value.UseExternalCalibration);

        // Only the used blocks are saved, in the string form that Read passes back to
        // DeserializeBlocks.
        writer.WriteString(FILE_NAME_TOKENS, value.FileNameService.SerializeUsedBlocks());
        writer.WriteString(FOLDER_NAME_TOKENS, value.FolderNameService.SerializeUsedBlocks());

        writer.WriteEndObject();
    }
}
