/*
 * Binds an ImportRecipe to the UI: each property setter writes to the recipe, raises its own
 * change and then fires OnChanged so the owner can react. The two token-editor view models are
 * created on first read and subscribe to their service's changes, which refresh
 * DestinationPathExample, currently just the root directory.
 */
using System;
using System.IO;
using Caliburn.Micro;
using EngineUtils;
using P1WindowsFoundation.FileNameBuilder;
using InSight.TokenPathBuildingService.Ui;

namespace InSight.Import;

internal class ImportRecipeItem : PropertyChangedBase, IRecipeItem
{
    private FileNameBuildingViewModel _fileNameBuildingViewModel;
    private FileNameBuildingViewModel _folderNameBuildingViewModel;
    private string _destinationPathExample = "";

    public ImportRecipeItem(ImportRecipe recipe, Action onChangedAction)
    {
        Recipe = recipe;
        OnChanged += onChangedAction;
    }

    public void Update() { }

    /// <summary>
    /// The static lambda gets this item as an argument rather than capturing it, and every service
    /// change calls UpdateExampleDestination.
    /// </summary>
    private void SubscribeToFileNameService(IFileNameBuildingService service)
    {
        EngineUtils.WeakEventHandler.PropertyChanged<IFileNameBuildingService, ImportRecipeItem>(service, this,
            static (_, b, __) => b.UpdateExampleDestination());
    }
    public event Action OnChanged;

    /// <summary>
    /// Writes straight to the recipe with no change notification and no OnChanged call.
    /// </summary>
    public string ImportRecipeFormat
    {
        get => Recipe.ImportRecipeFormat;
        set => Recipe.ImportRecipeFormat = value;
    }

    public string Name
    {
        get => Recipe.Name;
        set
        {
            Recipe.Name = value;
            NotifyOfPropertyChange(()=>Name);
            OnChanged?.Invoke();
        }
    }

    /// <summary>
    /// Created once on first read; reading this property is what subscribes the item to the
    /// file-name service.
    /// </summary>
    public FileNameBuildingViewModel FileNameBuildingViewModel
    {
        get
        {
            if (_fileNameBuildingViewModel != null) return _fileNameBuildingViewModel;

            _fileNameBuildingViewModel = new FileNameBuildingViewModel(Recipe.FileNameService, 2);
            SubscribeToFileNameService(Recipe.FileNameService);

            return _fileNameBuildingViewModel;
        }
    }

    public FileNameBuildingViewModel FolderNameBuildingViewModel
    {
        get
        {
            if (_folderNameBuildingViewModel != null) return _folderNameBuildingViewModel;

            _folderNameBuildingViewModel = new FileNameBuildingViewModel(Recipe.FolderNameService, 1);
            // The folder editor rejects the characters that Path.GetInvalidPathChars reports.
            _folderNameBuildingViewModel.SetInvalidCharacters(Path.GetInvalidPathChars());
            SubscribeToFileNameService(Recipe.FolderNameService);

            return _folderNameBuildingViewModel;
        }
    }

    public string DestinationRootDirectory
    {
        get => Recipe.DestinationRootDirectory;
        set
        {
            Recipe.DestinationRootDirectory = value;
            NotifyOfPropertyChange();
            UpdateExampleDestination();
            OnChanged?.Invoke();
        }
    }

    public bool AutoImportOnMemoryCardInsert
    {
        get => Recipe.AutoImportOnMemoryCardInsert;
        set
        {
            Recipe.AutoImportOnMemoryCardInsert = value;
            NotifyOfPropertyChange();
            UpdateExampleDestination();
            OnChanged?.Invoke();
        }
    }

    public string DestinationPathExample
    {
        get => _destinationPathExample;
        set => Set(ref _destinationPathExample, value);
    }

    /// <summary>
    /// Shows the root directory, or an empty string when it is null, and fires OnChanged, so any
    /// service edit also reaches the owner.
    /// </summary>
    public void UpdateExampleDestination()
    {
        DestinationPathExample = Recipe.DestinationRootDirectory ?? "";
        OnChanged?.Invoke();
    }

    public ImportRecipe Recipe { get; set; }
}
