/*
 * Reads and writes ProcessSpec as a JSON object with nine fixed property names. Read fills a fresh
 * ProcessSpec as each known name appears. Write emits all nine properties in a fixed order, so its
 * output can be read back by Read.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace InSight.Process.SideCar;

public class ProcessSpecJsonConverter : JsonConverter<ProcessSpec> {
    /// <summary>
    /// The reader must sit on the object's opening brace; anything else throws before any property
    /// is read.
    /// </summary>
    public override ProcessSpec? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options) {
        if (reader.TokenType != JsonTokenType.StartObject) {
            throw new JsonException("bad process recipe json format");
        }

        ProcessSpec spec = new();

        while (reader.Read()) {
            if (reader.TokenType == JsonTokenType.PropertyName) {
                string property = reader.GetString()!;
                // Moves from the name to its value token; values under names not in the switch are
                // not stored.
                reader.Read();
                switch (property) {
                    case "Type":
                        spec.Type = reader.GetString();
                        break;
                    case "Format":
                        // GetInt32 throws unless Format is a JSON number that fits an int, so a
                        // quoted "3" fails.
                        spec.Format = reader.GetInt32();
                        break;
                    case "ConvertConfigSerialized":
                        spec.ConvertConfigSerialized = reader.GetString();
                        break;
                    case "RGB0FileName":
                        spec.RGB0FileName = reader.GetString();
                        break;
                    case "RGB1FileName":
                        spec.RGB1FileName = reader.GetString();
                        break;
                    case "Nir0FileName":
                        spec.Nir0FileName = reader.GetString();
                        break;
                    case "RGB0ImageId":
                        spec.RGB0ImageId = reader.GetString();
                        break;
                    case "RGB1ImageId":
                        spec.RGB1ImageId = reader.GetString();
                        break;
                    case "Nir0ImageId":
                        spec.Nir0ImageId = reader.GetString();
                        break;
                }
            } else if (reader.TokenType == JsonTokenType.EndObject) {
                // Returns at the closing brace, leaving the reader on it as a JsonConverter must.
                return spec;
            }
        }

        // Reached only if the input ends before the object's closing brace.
        throw new JsonException("couldn't load ProcessSpec");
    }

    /// <summary>
    /// A null string is written as JSON null, and Read's GetString turns that back into null, so
    /// null fields round-trip.
    /// </summary>
    public override void Write(Utf8JsonWriter writer, ProcessSpec value, JsonSerializerOptions options) {
        writer.WriteStartObject();
        writer.WriteString("Type", value.Type!);
        writer.WriteNumber("Format", value.Format);
        writer.WriteString("ConvertConfigSerialized", value.ConvertConfigSerialized!);
        writer.WriteString("RGB0FileName", value.RGB0FileName!);
        writer.WriteString("RGB1FileName", value.RGB1FileName!);
        writer.WriteString("Nir0FileName", value.Nir0FileName!);
        writer.WriteString("RGB0ImageId", value.RGB0ImageId!);
        writer.WriteString("RGB1ImageId", value.RGB1ImageId!);
        writer.WriteString("Nir0ImageId", value.Nir0ImageId!);
        writer.WriteEndObject();
    }
}
