/*
 * Reads and writes an import recipe as one flat JSON object. Read starts on the opening brace and
 * takes one property at a time. It sets known values on a new recipe and skips unknown ones whole,
 * so the first closing brace it meets is the recipe's own. Properties missing from the input keep
 * the recipe's initial values. Write always emits all six properties in a fixed order, in a form
 * Read accepts. The two token properties go through the recipe's own name services, which turn
 * their blocks into strings and back.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using InSight.Import;

namespace InSight.JsonConverters;

/// <summary>
/// Converts an ImportRecipe to and from a flat JSON object, one property per recipe setting; the
/// name patterns are stored as the services' serialized blocks.
/// </summary>
internal class ImportRecipeJsonConverter : JsonConverter<ImportRecipe>
{
    /// <summary>
    /// Shared by Read and Write so the two sides always use the same property names.
    /// </summary>
    private const string FILE_NAME_TOKENS = "FileNameTokens";
    private const string FOLDER_NAME_TOKENS = "FolderNameTokens";

    public override ImportRecipe Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        // The reader must be positioned on the recipe's opening brace.
        if (reader.TokenType != JsonTokenType.StartObject)
        {
            throw new JsonException("bad import recipe json format");
        }
        var recipe = new ImportRecipe();

        while (reader.Read())
        {
            if (reader.TokenType == JsonTokenType.EndObject)
            {
                return recipe;
            }
            if (reader.TokenType != JsonTokenType.PropertyName)
            {
                continue;
            }
            var propertyName = reader.GetString();
            // Moves from the property name to its value.
            reader.Read();

            switch (propertyName)
            {
                case "ImportRecipeFormat":
                    // GetString throws for a token that is not a string, and GetBoolean for one
                    // that is not true or false; a JSON null gives a null string.
                    recipe.ImportRecipeFormat = reader.GetString();
                    break;
                case "Name":
                    recipe.Name = reader.GetString();
                    break;
                case "DestinationRootDirectory":
                    recipe.DestinationRootDirectory = reader.GetString();
                    break;
                case "AutoImportOnMemoryCardInsert":
                    recipe.AutoImportOnMemoryCardInsert = reader.GetBoolean();
                    break;
                case FILE_NAME_TOKENS:
                    // Loads the blocks into the service the new recipe already holds.
                    recipe.FileNameService.DeserializeBlocks(reader.GetString());
                    break;
                case FOLDER_NAME_TOKENS:
                    recipe.FolderNameService.DeserializeBlocks(reader.GetString());
                    break;
                default:
                    // An unknown property is skipped with whatever it holds.
                    reader.Skip();
                    break;
            }
        }
        // The input ran out before the recipe's closing brace.
        throw new JsonException("import recipe json ended early");
    }

    public override void Write(Utf8JsonWriter writer, ImportRecipe value, JsonSerializerOptions options)
    {
        writer.WriteStartObject();
        writer.WriteString("ImportRecipeFormat", value.ImportRecipeFormat);
        writer.WriteString("Name", value.Name);
        writer.WriteString("DestinationRootDirectory", value.DestinationRootDirectory);
        writer.WriteBoolean("AutoImportOnMemoryCardInsert", value.AutoImportOnMemoryCardInsert);
        writer.WriteString(FILE_NAME_TOKENS, value.FileNameService.SerializeUsedBlocks());
        writer.WriteString(FOLDER_NAME_TOKENS, value.FolderNameService.SerializeUsedBlocks());
        writer.WriteEndObject();
    }
}
