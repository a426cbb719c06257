/*
 * Holds shared UI settings and notifications as named DataEvent values, each created in the
 * constructor with its starting value. Sort option and sort direction are kept in plain properties
 * whose setters push the selection into ImageSortOptionChanged, so both kinds of sort change reach
 * listeners through that one event. Process recipes are looked up in ProcessRecipeList by the Guid
 * held in SelectedProcessRecipe, and each returned recipe passes through CheckRecipe, which can
 * turn off placing output next to source files. Constructor flags choose the built-in recipe set,
 * whether a Processed sort option exists and whether output may be placed with sources.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.Json;
using InSight.Import;
using P1Infrastructure.DataEvents;
using InSight.Process;
using InSight.UiMain;

namespace InSight.EventGroups
{
    /// <remarks>
    /// Events which are either changed by the UI or the UI is supposed to notice some service-side updates.
    /// </remarks>
    internal class UiConfigurationEventGroup
    {
        public DataEvent<bool> IsDebugMode { get; set; }

        public DataEvent<bool> ResourceMonitorVisibility { get; set; }

        public DataEvent<bool> ShowShortCuts { get; set; }

        public DataEvent<bool> AutoProcessOnDrop { get; set; }

        public DataEvent<bool> UseDistributedProcessing { get; set; }

        public DataEvent<IList<ImportRecipe>> ImportRecipes { get; set; }
        public DataEvent<IList<ProcessRecipe>> PrivateProcessRecipes { get; set; }
        /// <summary>
        /// Its event name is ProcessRecipesChanged, not the property name.
        /// </summary>
        public TriggerEvent ProcessRecipeListChanged { get; set; }

        /// <summary>
        /// Starts empty and has no setter; callers fill it in place, and GetSelectedProcessRecipe
        /// searches it.
        /// </summary>
        public List<ProcessRecipe> ProcessRecipeList { get; }

        public DataEvent<string> SelectedImportRecipe { get; set; }
        public DataEvent<Guid> SelectedProcessRecipe { get; set; }
        public DataEvent<string> DefaultOutputFileRecipe { get; set; }

        public DataEvent<string> CurrentUsbDriveLetter { get; set; }

        public DataEvent<bool> AutoCheckForFilesAlreadyCopied { get; set; }
        public DataEvent<bool> AddCopiedFilesToProject { get; set; }

        public DataEvent<MenuOptionModel> ImageSortOptionChanged { get; set; }

        /// <summary>
        /// Lower and upper bounds passed to ThumbnailWidth along with its starting value of 320.
        /// </summary>
        public const int ThumbnailWidthMin = 160;

        public const int ThumbnailWidthMax = 640;

        public DataEvent<int> ThumbnailWidth { get; set; }

        public DataEvent<bool> ShowProgressAnimation { get; set; }

        public DataEvent<long> EstimatedProcessingTimeMs { get; set; }
        public DataEvent<bool> IsImageSortDirty { get; set; }

        public DataEvent<int> UpdateImageSorting { get; set; }

        public DataEvent<bool> ShowImageInformation { get; set; }

        public DataEvent<bool> ShowPixelColor { get; set; }

        public DataEvent<ImageSdkProcessType> ProcessType { get; set; }

        public DataEvent<bool> IsCudaUsed { get; set; }

        public DataEvent<bool> AutomaticallyCreatePreviews { get; set; }

        public DataEvent<bool> SaveCreatedPreviewsAsJpegs { get; set; }

        public DataEvent<bool> ImageInfoShowThumbnails { get; set; }

        public DataEvent<bool> IsImageInfoExpanded { get; set; }

        public DataEvent<bool> IsCameraInfoExpanded { get; set; }

        public DataEvent<bool> IsImagePreviewExpanded { get; set; }

        public DataEvent<bool> IsImageHistogramExpanded { get; set; }

        public DataEvent<bool> IsAdjustmentPreviewExpanded { get; set; }

        public DataEvent<bool> IsAdjustmentHistogramExpanded { get; set; }

        public DataEvent<bool> IsAdjustmentsExpanded { get; set; }

        public DataEvent<bool> IsProfileSettingsExpanded { get; set; }
        
        public DataEvent<bool> IsFileSettingsExpanded { get; set; }

        public DataEvent<bool> InfoBarShowCopyRecipe { get; set; }

        public DataEvent<bool> InfoBarShowProcessRecipe { get; set; }

        public DataEvent<bool> InfoBarShowCards { get; set; }

        public DataEvent<bool> InfoBarShowCamera { get; set; }

        public DataEvent<bool> InfoBarShowThumbnailSize { get; set; }

        public DataEvent<bool> InfoBarShowDestinationDirectory { get; set; }

        public DataEvent<bool> InfoBarShowAutoScroll { get; set; }

        public DataEvent<bool> AutoScroll { get; set; }

        public DataEvent<bool> ShowAdvancedAdjustments { get; set; }

        public DataEvent<bool> ShowAllFilmCurves { get; set; }

        public DataEvent<bool> NormalizeHistogram { get; set; }

        public TriggerEvent RestoreWindowsPlaces { get; set; }

        /// <summary>
        /// Copy of the constructor flag; CheckRecipe ANDs each returned recipe's placement setting
        /// with it.
        /// </summary>
        private bool _isPlaceOutputNextToIIQsEnabled = true;

        /// <summary>
        /// allowMultipleRecipes picks three built-in process recipes or one,
        /// isPlaceOutputNextToIIQsEnabled is stored for CheckRecipe, and isProcessingEnabled adds
        /// the Processed sort option.
        /// </summary>
        public UiConfigurationEventGroup(bool allowMultipleRecipes, bool isPlaceOutputNextToIIQsEnabled, bool isProcessingEnabled)
        {
            _isPlaceOutputNextToIIQsEnabled = isPlaceOutputNextToIIQsEnabled;
            AutomaticallyCreatePreviews = new DataEvent<bool>("AutomaticallyCreatePreviews") { Data = true };
            SaveCreatedPreviewsAsJpegs = new DataEvent<bool>("SaveCreatedPreviewsAsJpegs") { Data = true };
            IsDebugMode = new DataEvent<bool>("IsDebugMode") { Data = false };
            ResourceMonitorVisibility = new DataEvent<bool>("ResourceMonitorVisibility") { Data = true };
            ShowShortCuts = new DataEvent<bool>("ShowShortCuts") { Data = true };
            AutoProcessOnDrop = new DataEvent<bool>("AutoProcessOnDrop") { Data = false };
            UseDistributedProcessing = new DataEvent<bool>("UseDistributedProcessing") { Data = true };
            ShowProgressAnimation = new DataEvent<bool>("ShowProgressAnimation") { Data = false };
            // 15 * 1000 = 15000 ms, a starting estimate of 15 seconds.
            EstimatedProcessingTimeMs = new DataEvent<long>("EstimatedProcessingTimeMs") { Data = 15 * 1000 };
            IsImageSortDirty = new DataEvent<bool>("IsImageSortDirty") { Data = false };

            var importRecipes = new List<ImportRecipe>
            {
                new() { Name = "Copy Recipe 1" },
                new() { Name = "Copy Recipe 2" },
                new() { Name = "Copy Recipe 3" }
            };
            // The second argument returns false for any pair of lists, and the third builds a new
            // list through a JSON serialize and deserialize round trip, so the result holds new
            // objects rather than references into the input.
            ImportRecipes = new DataEvent<IList<ImportRecipe>>("ImportRecipes", importRecipes,
                (_, __) => false,
                value => JsonSerializer.Deserialize<IList<ImportRecipe>>(JsonSerializer.Serialize(value)));
            // Defaults to the first copy recipe's name, here Copy Recipe 1; the empty-string
            // fallback applies only to an empty list.
            SelectedImportRecipe = new DataEvent<string>("SelectedImportRecipe") { Data = importRecipes.FirstOrDefault()?.Name ?? string.Empty };
            CurrentUsbDriveLetter = new DataEvent<string>("CurrentUsbDriveLetter") { Data = string.Empty };

            AutoCheckForFilesAlreadyCopied = new DataEvent<bool>("AutoCheckForFilesAlreadyCopied") { Data = true };
            AddCopiedFilesToProject = new DataEvent<bool>("AddCopiedFilesToProject") { Data = true };

            DefaultOutputFileRecipe = new DataEvent<string>("DefaultOutputFileRecipe") { Data = string.Empty };

            // Every built-in recipe asks before overwriting, writes JPEG, places output with the
            // source files and is marked default; only the first one's Id is read below.
            List<ProcessRecipe> processRecipes = allowMultipleRecipes
                ? new List<ProcessRecipe>
                {
                    new()
                    {
                        Name = "Nice", OverwriteMode = ProcessRecipe.OverwriteModeType.Ask, OutputFileType = ProcessRecipe.FileType.Jpeg, PlaceOutputFilesWithSourceFiles = true,
                        IsDefaultRecipe = true
                    },
                    new()
                    {
                        Name = "Quick'n'Dirty", OverwriteMode = ProcessRecipe.OverwriteModeType.Ask, OutputFileType = ProcessRecipe.FileType.Jpeg, PlaceOutputFilesWithSourceFiles = true,
                        IsDefaultRecipe = true
                    },
                    new()
                    {
                        Name = "Small", OverwriteMode = ProcessRecipe.OverwriteModeType.Ask, OutputFileType = ProcessRecipe.FileType.Jpeg, PlaceOutputFilesWithSourceFiles = true,
                        IsDefaultRecipe = true
                    }
                }
                : new List<ProcessRecipe>
                {
                    new() { Name = "Core", OverwriteMode = ProcessRecipe.OverwriteModeType.Ask, OutputFileType = ProcessRecipe.FileType.Jpeg, PlaceOutputFilesWithSourceFiles = true, IsDefaultRecipe = true }
                };

            ProcessRecipeListChanged = new TriggerEvent("ProcessRecipesChanged");
            // Starts empty, so until callers add recipes GetSelectedProcessRecipe finds nothing,
            // resets the selection to Guid.Empty and returns null.
            ProcessRecipeList = new List<ProcessRecipe>();
            // Takes the Id of the first built-in recipe, or Guid.Empty if that list were empty.
            SelectedProcessRecipe = new DataEvent<Guid>("SelectedProcessRecipe") { Data = processRecipes.FirstOrDefault()?.Id ?? Guid.Empty };

            // The fourth constructor argument is true only for the first entry, which is also the
            // one selected below.
            ImageSortOptions = new List<MenuOptionModel>
            {
                new("Capture Number", nameof(ImageSortOption.CaptureNumber), nameof(ImageSortOption), true),
                new("GPS Timestamp", nameof(ImageSortOption.GpsTimestamp), nameof(ImageSortOption), false),
                new("Exif Time", nameof(ImageSortOption.ExifTime), nameof(ImageSortOption), false),
                new("Quality", nameof(ImageSortOption.Quality), nameof(ImageSortOption), false),
                new("Raw Path", nameof(ImageSortOption.RawPath), nameof(ImageSortOption), false),
                new("Serial No", nameof(ImageSortOption.RawPath), nameof(ImageSortOption), false)
            };
            // When processing is enabled, Processed is appended after the six fixed options, at
            // index 6.
            if (isProcessingEnabled)
            {
                ImageSortOptions.Add(new MenuOptionModel("Processed", nameof(ImageSortOption.Processed), nameof(ImageSortOption), false));
            }
            // This runs before ImageSortOptionChanged exists, so the setter's null check skips the
            // event and only the field is set; the event is then created with the same option.
            SelectedImageSortOption = ImageSortOptions[0];
            ImageSortOptionChanged = new DataEvent<MenuOptionModel>("ImageSortOptionChanged", ImageSortOptions[0]);

            ImageSortDirections = new List<MenuOptionModel>
            {
                new(nameof(ListSortDirection.Ascending), nameof(ListSortDirection.Ascending), nameof(ListSortDirection), true),
                new(nameof(ListSortDirection.Descending), nameof(ListSortDirection.Descending), nameof(ListSortDirection), false)
            };
            // Unlike the option above, this runs after ImageSortOptionChanged is created, so the
            // setter already sets the event data to null and back to Capture Number.
            SelectedImageSortDirection = ImageSortDirections[0];
            UpdateImageSorting = new DataEvent<int>("UpdateImageSorting") { Data = 0 };

            // Created with the name ThumbnailSize rather than the property name, a start of 320
            // and the min and max constants.
            ThumbnailWidth = new DataEvent<int>("ThumbnailSize", 320, ThumbnailWidthMin, ThumbnailWidthMax);

            ShowImageInformation = new DataEvent<bool>("ShowImageInformation") { Data = true };
            ShowPixelColor = new DataEvent<bool>("ShowPixelColor") { Data = true };

            ProcessType = new DataEvent<ImageSdkProcessType>("ProcessType") { Data = ImageSdkProcessType.Automatic };
            IsCudaUsed = new DataEvent<bool>("IsCudaUsed") { Data = true };

            ImageInfoShowThumbnails = new DataEvent<bool>("ImageInfoShowThumbnails") { Data = true };
            // All panel expanded states start open except camera info.
            IsImageInfoExpanded = new DataEvent<bool>("IsImageInfoExpanded") { Data = true };
            IsCameraInfoExpanded = new DataEvent<bool>("IsCameraInfoExpanded") { Data = false };
            IsImagePreviewExpanded = new DataEvent<bool>("IsImagePreviewExpanded") { Data = true };
            IsImageHistogramExpanded = new DataEvent<bool>("IsImageHistogramExpanded") { Data = true };
            IsAdjustmentPreviewExpanded = new DataEvent<bool>("IsAdjustmentPreviewExpanded") { Data = true };
            IsAdjustmentHistogramExpanded = new DataEvent<bool>("IsAdjustmentHistogramExpanded") { Data = true };
            IsAdjustmentsExpanded = new DataEvent<bool>("IsAdjustmentsExpanded") { Data = true };
            IsProfileSettingsExpanded = new DataEvent<bool>("IsProfileSettingsExpanded") { Data = true };
            IsFileSettingsExpanded = new DataEvent<bool>("IsFileSettingsExpanded") { Data = true };

            // All info bar items start shown except auto-scroll.
            InfoBarShowCopyRecipe = new DataEvent<bool>("InfoBarShowCopyRecipe") { Data = true };
            InfoBarShowProcessRecipe = new DataEvent<bool>("InfoBarShowProcessRecipe") { Data = true };
            InfoBarShowCamera = new DataEvent<bool>("InfoBarShowCamera") { Data = true };
            InfoBarShowCards = new DataEvent<bool>("InfoBarShowCards") { Data = true };
            InfoBarShowThumbnailSize = new DataEvent<bool>("InfoBarShowThumbnailSize") { Data = true };
            InfoBarShowDestinationDirectory = new DataEvent<bool>("InfoBarShowDestinationDirectory") { Data = true };
            InfoBarShowAutoScroll = new DataEvent<bool>("InfoBarShowAutoScroll") { Data = false };

            // The event name AutoScrollThumbnails differs from the property name.
            AutoScroll = new DataEvent<bool>("AutoScrollThumbnails") { Data = false };
            ShowAdvancedAdjustments = new DataEvent<bool>("ShowAdvancedAdjustments") { Data = false };
            ShowAllFilmCurves = new DataEvent<bool>("ShowAllFilmCurves") { Data = false };
            NormalizeHistogram = new DataEvent<bool>("NormalizeHistogram") { Data = true };
            
            RestoreWindowsPlaces = new TriggerEvent("RestoreWindowsPlaces");
        }

        public List<MenuOptionModel> ImageSortOptions { get; set; }

        public List<MenuOptionModel> ImageSortDirections { get; set; }

        /// <summary>
        /// The setter always updates the field, and also the event once the event exists.
        /// </summary>
        public MenuOptionModel SelectedImageSortOption
        {
            get => _selectedImageSortOption;

            set
            {
                _selectedImageSortOption = value;
                // Null only during construction, when this setter runs before the event is
                // assigned.
                if (ImageSortOptionChanged != null)
                {
                    ImageSortOptionChanged.Data = _selectedImageSortOption;
                }
            }
        }

        public MenuOptionModel SelectedImageSortDirection
        {
            get
            {
                return _selectedImageSortDirection;
            }

            // A direction change is reported through the option event, since there is no separate
            // direction event.
            set
            {
                _selectedImageSortDirection = value;
                if (ImageSortOptionChanged != null)
                {
                    // Passing through null means the last assignment never repeats the value
                    // already held, so the event receives a new value even when only the direction
                    // changed.
                    ImageSortOptionChanged.Data = null;
                    ImageSortOptionChanged.Data = _selectedImageSortOption;
                }
            }
        }

        /// <summary>
        /// Both start null until the constructor assigns the first sort option and Ascending.
        /// </summary>
        private MenuOptionModel _selectedImageSortOption;

        private MenuOptionModel _selectedImageSortDirection;

        /// <summary>
        /// Returns the recipe in ProcessRecipeList whose Id matches SelectedProcessRecipe. If none
        /// matches but the list has entries, the first entry is selected and returned; for example
        /// a stale Id with a list of two recipes selects and returns the first. An empty list
        /// resets the selection to Guid.Empty and returns null. Any returned recipe goes through
        /// CheckRecipe.
        /// </summary>
        public ProcessRecipe GetSelectedProcessRecipe()
        {
            var selectedId = SelectedProcessRecipe.Data;

            var recipe = ProcessRecipeList.FirstOrDefault(r => r.Id == selectedId);
            if (recipe != null)
            {
                return CheckRecipe(recipe);
            }

            if (ProcessRecipeList.Count > 0)
            {
                // Writing the fallback Id back keeps later calls on the same recipe without
                // repeating the fallback.
                SelectedProcessRecipe.Data = ProcessRecipeList[0].Id;
                return CheckRecipe(ProcessRecipeList[0]);
            }

            SelectedProcessRecipe.Data = Guid.Empty;
            return null;
        }

        /// <summary>
        /// Modifies the recipe in place: with the flag false, PlaceOutputFilesWithSourceFiles
        /// becomes false and stays false on later calls for this instance; with the flag true the
        /// value is left as it was.
        /// </summary>
        private ProcessRecipe CheckRecipe(ProcessRecipe recipe)
        {
            recipe.PlaceOutputFilesWithSourceFiles &= _isPlaceOutputNextToIIQsEnabled;
            return recipe;
        }

        /// <summary>
        /// Values for ProcessType, which starts as Automatic.
        /// </summary>
        public enum ImageSdkProcessType
        {
            Automatic,
            CUDA,
            CPU
        }
    }
}
