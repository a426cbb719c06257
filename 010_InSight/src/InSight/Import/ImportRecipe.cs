/*
 * Holds one import recipe's settings, serialized through ImportRecipeJsonConverter, with file-name
 * and folder-name token services created in the constructor; the file-name example uses the .IIQ
 * extension.
 */
using System.Text.Json.Serialization;
using InSight.JsonConverters;
using InSight.TokenPathBuildingService;

namespace InSight.Import;

[JsonConverter(typeof(ImportRecipeJsonConverter))]
internal class ImportRecipe
{
    public ImportRecipe()
    {
        FileNameService = new FileNameBuildingService { ExampleFileNameExtension = ".IIQ" };
        FolderNameService = new FolderNameBuildingService();
    }

    public string ImportRecipeFormat { get; set; } = "0";
    public string Name { get; set; }

    public string DestinationRootDirectory { get; set; }

    public bool AutoImportOnMemoryCardInsert { get; set; }

    public FolderNameBuildingService FolderNameService { get; }
    public FileNameBuildingService FileNameService { get; }

    /// <summary>
    /// Copies the three scalar settings, then fills each of the copy's own new token services from
    /// the source's serialized used blocks, because the service properties are get-only and cannot
    /// be assigned.
    /// </summary>
    public ImportRecipe DeepCopy()
    {
        var copy = new ImportRecipe
        {
            Name = Name,
            DestinationRootDirectory = DestinationRootDirectory,
            AutoImportOnMemoryCardInsert = AutoImportOnMemoryCardInsert
        };

        var serializeUsedBlocks = FileNameService.SerializeUsedBlocks();
        copy.FileNameService.DeserializeBlocks(serializeUsedBlocks);

        var serializeUsedBlocks2 = FolderNameService.SerializeUsedBlocks();
        copy.FolderNameService.DeserializeBlocks(serializeUsedBlocks2);

        return copy;
    }
}
