/*
 * Describes one saved output recipe: where converted images go, how existing files are handled,
 * the output file type and pixel format, JPEG options, serialized conversion settings, and
 * token-driven folder and file name builders. A custom JSON converter handles serialization, and a
 * few properties are marked to stay out of JSON. The constructor seeds the JPEG defaults from a
 * fresh JpegConfig. The OutputFileType setter keeps the file name builder's example extension in
 * step. DeepCopy, Equals and GetHashCode cover the same set of settings and treat the name
 * builders through their SerializeUsedBlocks results.
 */
using InSight.JsonConverters;
using InSight.TokenPathBuildingService;
using P1.ImageSdk;
using P1Infrastructure.Logging;
using System;
using System.Text.Json.Serialization;

namespace InSight.Process
{
    [JsonConverter(typeof(ProcessRecipeJsonConverter))]
    internal class ProcessRecipe
    {
        public enum OverwriteModeType
        {
            Ask,
            Overwrite,
            Skip,
        }

        public enum FileType
        {
            Tiff,
            Jpeg,
        }

        public enum JpegDistortionType
        {
            None,
            Pix4d
        }

        public enum OutputFormatType
        {
            Rgb24,
            Rgb48,
        }
        /// <summary>
        /// Empty by default; the item's example path uses it only when
        /// PlaceOutputFilesWithSourceFiles is false.
        /// </summary>
        public string DestinationRootDirectory { get; set; } = "";
        public bool ContinueOnError { get; set; } = true;
        /// <summary>
        /// Initialized directly rather than through OutputFileType, so constructing a recipe does
        /// not set the file name builder's example extension; only later assignments do.
        /// </summary>
        private FileType _outputFileType = FileType.Jpeg;
        public bool PlaceOutputFilesWithSourceFiles { get; set; } = true;
        public string ProcessRecipeFormat { get; set; } = "0";
        /// <summary>
        /// Empty means the recipe is not a default one; only the IsDefaultRecipe setter writes it.
        /// </summary>
        public string DefaultRecipeName { get; private set; } = string.Empty; // stores with name that the recipe was based
        /// <summary>
        /// Kept out of JSON; DeepCopy does not copy it and Equals does not compare it.
        /// </summary>
        [JsonIgnore]
        public string SerializedCache { get; set; } = string.Empty;

        public ProcessRecipe()
        {
            // Each construction gets a new Id, so a DeepCopy into a fresh recipe has a different
            // Id from its source; Equals ignores Id.
            Id = Guid.NewGuid();
            FileNameService = new FileNameBuildingService();
            FolderNameService = new FolderNameBuildingService();
            var jpegConfig = new JpegConfig();
            JpegQuality = jpegConfig.quality;

            // Translates the SDK's distortion enum into the recipe's own enum. For any other value
            // it only logs a warning, which leaves the property at None, the enum's default.
            switch (jpegConfig.commonConfig.includeDistortionParameters)
            {
                case DistortionParamType.None:
                    JpegIncludeDistortionParameters = JpegDistortionType.None;
                    break;
                case DistortionParamType.Pix4D:
                    JpegIncludeDistortionParameters = JpegDistortionType.Pix4d;
                    break;
                default:
                    Logger.LogWarning("Please update ProcessRecipe to handle new distortion parameter type");
                    break;
            }
            // Set to true regardless of JpegConfig, unlike the neighbouring JPEG settings.
            JpegOverwriteFocalLength = true;
            JpegIncludeMetricCalibration = jpegConfig.commonConfig.includeMetricCalibration;
            OutputFormat = OutputFormatType.Rgb24;
        }

        /// <summary>
        /// Has no initializer, so Name is null until assigned; DisplayName returns the same value.
        /// </summary>
        public string Name { get; set; }
        public OverwriteModeType OverwriteMode { get; set; }
        public FileType OutputFileType
        {
            get { return _outputFileType; }
            // Only Tiff and Jpeg change the example extension, and the stored extension carries a
            // leading dot, unlike the value from FileTypeToExtension.
            set
            {
                _outputFileType = value;
                switch (_outputFileType)
                {
                    case FileType.Tiff:
                        FileNameService.ExampleFileNameExtension = ".tiff";
                        break;
                    case FileType.Jpeg:
                        FileNameService.ExampleFileNameExtension = ".jpg";
                        break;
                }
            }
        }


        public int JpegQuality { get; set; }
        public bool JpegIncludeMetricCalibration { get; set; }
        public JpegDistortionType JpegIncludeDistortionParameters { get; set; }
        public bool JpegOverwriteFocalLength { get; set; }
        public FolderNameBuildingService FolderNameService { get; } // with Tokens for the folder name
        public FileNameBuildingService FileNameService { get; } // with Tokens for the filename
        public bool UseExternalCalibration { get; set; }
        public string ConvertConfigSerialized { get; set; }
        public OutputFormatType OutputFormat { get; set; }

        [JsonIgnore]
        public bool IsDefaultRecipe
        {
            get { return !string.IsNullOrEmpty(DefaultRecipeName); }
            set
            {
                // Captures Name at the moment of setting, so a later rename does not update
                // DefaultRecipeName. Setting true while Name is null or empty leaves
                // IsDefaultRecipe false. For example, with Name "Standard", setting true gives
                // DefaultRecipeName "Standard".
                DefaultRecipeName = value ? Name : string.Empty;
            }
        }
        /// <summary>
        /// Not part of Equals or GetHashCode, so recipes with different Ids can compare equal.
        /// </summary>
        public Guid Id { get; set; }
        [JsonIgnore]
        public string DisplayName => Name;
        public string FileTypeToExtension()
        {
            switch (OutputFileType)
            {
                case FileType.Tiff:
                    return "tiff";
                case FileType.Jpeg:
                    return "jpg";
            }

            // Reached only for a value outside the two declared file types, such as a cast
            // integer.
            throw new NotImplementedException($"Could not determine extension for FileType");
        }

        // creates a deep copy of current ProcessRecipe object
        public ProcessRecipe DeepCopy(ProcessRecipe newRecipe = null)
        {
            // When a target is passed, its settings are overwritten in place, and it keeps its own
            // Id, SerializedCache and ProcessRecipeFormat.
            if (newRecipe == null)
            {
                newRecipe = new ProcessRecipe();
            }
            newRecipe.Name = Name;
            newRecipe.DestinationRootDirectory = DestinationRootDirectory;
            newRecipe.OverwriteMode = OverwriteMode;
            newRecipe.ContinueOnError = ContinueOnError;
            newRecipe.ConvertConfigSerialized = ConvertConfigSerialized;
            // Goes through the property setter, so the target's file name builder gets the
            // matching example extension.
            newRecipe.OutputFileType = OutputFileType;
            newRecipe.PlaceOutputFilesWithSourceFiles = PlaceOutputFilesWithSourceFiles;
            newRecipe.JpegQuality = JpegQuality;
            newRecipe.JpegOverwriteFocalLength = JpegOverwriteFocalLength;
            newRecipe.JpegIncludeDistortionParameters = JpegIncludeDistortionParameters;
            newRecipe.JpegIncludeMetricCalibration = JpegIncludeMetricCalibration;
            newRecipe.OutputFormat = OutputFormat;
            // Must come after the Name assignment, because the setter stores the target's current
            // Name as DefaultRecipeName.
            newRecipe.IsDefaultRecipe = IsDefaultRecipe;
            newRecipe.UseExternalCalibration = UseExternalCalibration;

            // The name builders are get-only, so their state is moved by serializing the used
            // blocks and deserializing them into the target's own builders.
            var fileBlocks = FileNameService.SerializeUsedBlocks();
            newRecipe.FileNameService.DeserializeBlocks(fileBlocks);

            var folderBlocks = FolderNameService.SerializeUsedBlocks();
            newRecipe.FolderNameService.DeserializeBlocks(folderBlocks);
            return newRecipe;
        }

        public static bool operator ==(ProcessRecipe left, ProcessRecipe right)
        {
            if (ReferenceEquals(left, right))
            {
                return true;
            }

            if (left is null || right is null)
            {
                return false;
            }

            return left.Equals(right);
        }

        public static bool operator !=(ProcessRecipe left, ProcessRecipe right)
        {
            return !(left == right);
        }

        public override bool Equals(object obj)
        {
            // Id, ProcessRecipeFormat, DefaultRecipeName and SerializedCache are not compared, so
            // recipes that differ only in those are equal.
            var other = obj as ProcessRecipe;
            if (other is null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // The two name builders count as equal when their SerializeUsedBlocks results are
            // equal by ==.
            return Name == other.Name &&
                   DestinationRootDirectory == other.DestinationRootDirectory &&
                   OverwriteMode == other.OverwriteMode &&
                   ContinueOnError == other.ContinueOnError &&
                   ConvertConfigSerialized == other.ConvertConfigSerialized &&
                   OutputFileType == other.OutputFileType &&
                   PlaceOutputFilesWithSourceFiles == other.PlaceOutputFilesWithSourceFiles &&
                   JpegQuality == other.JpegQuality &&
                   JpegOverwriteFocalLength == other.JpegOverwriteFocalLength &&
                   JpegIncludeDistortionParameters == other.JpegIncludeDistortionParameters &&
                   JpegIncludeMetricCalibration == other.JpegIncludeMetricCalibration &&
                   OutputFormat == other.OutputFormat &&
                   UseExternalCalibration == other.UseExternalCalibration &&
                   FileNameService.SerializeUsedBlocks() == other.FileNameService.SerializeUsedBlocks() &&
                   FolderNameService.SerializeUsedBlocks() == other.FolderNameService.SerializeUsedBlocks();
        }

        public override int GetHashCode()
        {
            // Hashes the same values that Equals compares, so equal recipes hash alike. All of
            // these values are mutable, so the hash changes if a recipe is edited while it sits in
            // a hash-based collection.
            var hash = new HashCode();
            hash.Add(Name);
            hash.Add(DestinationRootDirectory);
            hash.Add(OverwriteMode);
            hash.Add(ContinueOnError);
            hash.Add(ConvertConfigSerialized);
            hash.Add(OutputFileType);
            hash.Add(PlaceOutputFilesWithSourceFiles);
            hash.Add(JpegQuality);
            hash.Add(JpegOverwriteFocalLength);
            hash.Add(JpegIncludeDistortionParameters);
            hash.Add(JpegIncludeMetricCalibration);
            hash.Add(OutputFormat);
            hash.Add(UseExternalCalibration);
            hash.Add(FileNameService.SerializeUsedBlocks());
            hash.Add(FolderNameService.SerializeUsedBlocks());
            return hash.ToHashCode();
        }
    }
}
