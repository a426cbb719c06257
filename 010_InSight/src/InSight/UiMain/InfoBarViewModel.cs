/*
 * Backs the main window's info bar: it mirrors settings held in the shared UI configuration event
 * group into bindable properties and writes user choices back into that group. Configuration
 * changes arrive through a data event dispatcher on the current WPF dispatcher at background
 * priority, and HandleDataEvent maps each subscription id to a refresh of the affected properties
 * or lists. The process recipe selector is a list of recipe names plus a trailing editor entry,
 * kept index-aligned with a parallel list of recipe ids. Thumbnail width, sort choice, auto scroll
 * and the show flags are read from the group rather than cached, so most updates only need a
 * change notification.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Caliburn.Micro;
using InSight.EventGroups;
using InSight.ImageFiles;
using InSight.Process;
using InSight.UiMain.UiEditProcessRecipesDialog;
using InSight.UiMain.UiExternalDrive;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain
{
    /// <summary>
    /// Implements IDataEventHandler so the dispatcher built in the constructor can hand
    /// configuration events to HandleDataEvent.
    /// </summary>
    internal class InfoBarViewModel : PropertyChangedBase, IDataEventHandler
    {
        /// <summary>
        /// Ids passed with each Subscribe call and switched on in HandleDataEvent; several items
        /// share one id when they need the same refresh, such as the six info bar show flags that
        /// all map to kShowOptions.
        /// </summary>
        private enum EventId
        {
            kProcessRecipesChanged,
            kImageSort,
            kImageSortIsDirty,
            kShowOptions,
            kThumbnailWidth,
            kShowAutoScroll,
            kAutoScroll,
        }

        public InfoBarViewModel(
            IWindowManager windowManager,
            IPreviewKeyboardHandler keyboardHandler,
            ProgramOptions programOptions,
            UiConfigurationEventGroup uiConfigurationEventGroup,
            ProcessRecipeManager processRecipeManager,
            ImageFileManager imageFileManager,
            Action openFileTokenDialog)
        {
            _windowManager = windowManager;
            _uiConfigurationEventGroup = uiConfigurationEventGroup;
            _imageFileManager = imageFileManager;
            _openFileTokenDialog = openFileTokenDialog;
            // Follows the image file manager so the queue text and the update-from-queue button
            // track its queued image count.
            _imageFileManager.PropertyChanged += OnImageFileManagerPropertyChanged;

            // Must exist before the subscriptions below, which all register this dispatcher; it is
            // bound to the dispatcher of the thread that builds this view model and uses
            // background priority.
            _dataEventDispatcher = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher, System.Windows.Threading.DispatcherPriority.Background);
            _uiConfigurationEventGroup.ProcessRecipeListChanged.Subscribe(_dataEventDispatcher, (int)EventId.kProcessRecipesChanged);
            _uiConfigurationEventGroup.SelectedProcessRecipe.Subscribe(_dataEventDispatcher, (int)EventId.kProcessRecipesChanged);
            _uiConfigurationEventGroup.IsImageSortDirty.Subscribe(_dataEventDispatcher, (int)EventId.kImageSortIsDirty);
            _uiConfigurationEventGroup.InfoBarShowCopyRecipe.Subscribe(_dataEventDispatcher, (int)EventId.kShowOptions);
            _uiConfigurationEventGroup.InfoBarShowProcessRecipe.Subscribe(_dataEventDispatcher, (int)EventId.kShowOptions);
            _uiConfigurationEventGroup.InfoBarShowCards.Subscribe(_dataEventDispatcher, (int)EventId.kShowOptions);
            _uiConfigurationEventGroup.InfoBarShowCamera.Subscribe(_dataEventDispatcher, (int)EventId.kShowOptions);
            _uiConfigurationEventGroup.InfoBarShowThumbnailSize.Subscribe(_dataEventDispatcher, (int)EventId.kShowOptions);
            _uiConfigurationEventGroup.InfoBarShowDestinationDirectory.Subscribe(_dataEventDispatcher, (int)EventId.kShowOptions);
            _uiConfigurationEventGroup.ThumbnailWidth.Subscribe(_dataEventDispatcher, (int)EventId.kThumbnailWidth);
            _uiConfigurationEventGroup.InfoBarShowAutoScroll.Subscribe(_dataEventDispatcher, (int)EventId.kShowAutoScroll);
            _uiConfigurationEventGroup.AutoScroll.Subscribe(_dataEventDispatcher, (int)EventId.kAutoScroll);

            // Assigning through the property setter rather than only reading the group ticks the
            // stored option in the sort menu and raises the sort notifications.
            SelectedImageSortOption = uiConfigurationEventGroup.SelectedImageSortOption;
            IsImageSortDirty = _uiConfigurationEventGroup.IsImageSortDirty.Data;
            // The external cards toggle is offered only when card support is enabled; the
            // thumbnail and destination toggles below are added in every case.
            if (programOptions.EnableCardSupport)
            {
                ShowOptions.Add(new MenuCheckBox("Show External Cards", _uiConfigurationEventGroup.InfoBarShowCards));
            }

            // These program options feed ShowDestinationDirectory and ShowProcessRecipe, which
            // require them on top of the info bar show flags.
            _isProcessingEnabled = programOptions.EnableProcessing;
            _enableMultipleRecipes = programOptions.EnableSelectRecipes;
            // Camera can't be disabled this way, covered by license and error dialog already.
            ShowOptions.Add(new MenuCheckBox("Show Thumbnail +/-", _uiConfigurationEventGroup.InfoBarShowThumbnailSize));
            ShowOptions.Add(new MenuCheckBox("Show Destination Directory", _uiConfigurationEventGroup.InfoBarShowDestinationDirectory));

            // One editor instance is created here and reused; OpenProcessRecipeEditor
            // re-initializes it before each showing.
            _editProcessRecipesViewModel = new EditProcessRecipesViewModel(
                processRecipeManager, _uiConfigurationEventGroup, keyboardHandler);

            // No event has fired yet, so the thumbnail buttons, recipe list and destination
            // preview are filled once here from the group's current data.
            UpdateThumbnailButtons();
            UpdateProcessList();
            UpdateDestinationPath();
        }

        public bool ShowThumbnailSizeButtons { get; private set; } = true;
        public ObservableCollection<ExternalCardViewModel> ExternalDrives { get; } = [];
        /// <summary>
        /// Entries for the show-options menu, each wrapping one of the info bar show flags of the
        /// configuration group.
        /// </summary>
        public ObservableCollection<MenuCheckBox> ShowOptions { get; set; } = [];

        /// <summary>
        /// Rebuilds the recipe selector from the group: one display item per recipe, then the
        /// editor entry at the end, while the id list holds only the recipes, so index i in both
        /// lists names the same recipe. It then selects the index whose id matches the group's
        /// selected recipe, falling back to 0. Example: with recipes A, B, C and B selected, the
        /// list is A, B, C, editor entry and the index becomes 1.
        /// </summary>
        private void UpdateProcessList()
        {
            _processRecipeList = _uiConfigurationEventGroup.ProcessRecipeList.Select(p => new ProcessRecipeDisplayItem
            {
                Name = p.Name,
                IsDefaultRecipe = p.IsDefaultRecipe,
            }).ToList();
            _processRecipeIds = _uiConfigurationEventGroup.ProcessRecipeList.Select(p => p.Id).ToList();
            _processRecipeList.Add(new ProcessRecipeDisplayItem
            {
                Name = Strings.Lookup("Generic", "Add/Remove/Rename") + "...",
                IsDefaultRecipe = false
            });

            var selectedId = _uiConfigurationEventGroup.SelectedProcessRecipe.Data;
            var found = false;
            for (var i = 0; i < _processRecipeIds.Count; i++)
            {
                if (_processRecipeIds[i] == selectedId)
                {
                    // Goes through the property setter; if the index differs, the setter writes
                    // the id back and calls this method again, where the same index is found, Set
                    // reports no change and the nesting ends.
                    SelectedProcessRecipeIndex = i;
                    found = true;
                    break;
                }
            }

            if (!found)
            {
                SelectedProcessRecipeIndex = 0;
            }

            // The list is replaced rather than edited in place, so the control must be told to
            // re-read both the list and the index.
            NotifyOfPropertyChange(() => ProcessRecipeList);
            NotifyOfPropertyChange(() => SelectedProcessRecipeIndex);
        }

        /// <summary>
        /// Builds the destination preview and the root used by OnOpenInExplorer from the selected
        /// recipe. With root R, folder example F and file example N the text is R\F\N, and an empty
        /// F gives R\N. When output goes next to the source files, the root becomes a relative
        /// folder named after the output type, such as .\JPG\F\N, and opening in Explorer is turned
        /// off. With no selected recipe both strings are cleared.
        /// </summary>
        private void UpdateDestinationPath()
        {
            var recipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
            if (recipe != null)
            {
                DestinationPathExample = recipe?.DestinationRootDirectory;
                var folderNameSlash = "\\";
                if (string.IsNullOrEmpty(recipe.FolderNameService.TokenExample))
                {
                    // Then don't show any folder name or slash
                    folderNameSlash = "";
                }

                // Only TIFF and JPEG map to an extension; any other output type shows as ?? in the
                // relative preview.
                var fileExtension = "??";
                switch (recipe.OutputFileType)
                {
                    case ProcessRecipe.FileType.Tiff:
                        fileExtension = "tiff";
                        break;
                    case ProcessRecipe.FileType.Jpeg:
                        fileExtension = "jpg";
                        break;
                }

                if (recipe.PlaceOutputFilesWithSourceFiles)
                {
                    // HE-891
                    DestinationPathExample =
                        $".\\{fileExtension.ToUpper()}\\{recipe.FolderNameService.TokenExample}{folderNameSlash}{recipe.FileNameService.TokenExample}";
                    IsOpenInExplorerEnabled = false;
                }
                else
                {
                    DestinationPathExample = $"{recipe.DestinationRootDirectory}\\{recipe.FolderNameService.TokenExample}{folderNameSlash}{recipe.FileNameService.TokenExample}";
                    IsOpenInExplorerEnabled = true;
                }

                // Stored in both layouts, so the field follows the selected recipe even while
                // Explorer opening is off.
                _destinationRoot = recipe.DestinationRootDirectory;
            }
            else
            {
                DestinationPathExample = string.Empty;
                _destinationRoot = string.Empty;
            }
        }

        /// <summary>
        /// Receives the id given at subscription, cast back to EventId. Because most properties
        /// read straight from the group, raising change notifications is enough for bindings to see
        /// new values; recipe changes first need the cached list and destination preview rebuilt.
        /// </summary>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch ((EventId)clientId)
            {
                case EventId.kProcessRecipesChanged:
                    UpdateProcessList();
                    UpdateDestinationPath();
                    break;

                case EventId.kImageSort:
                    NotifyOfPropertyChange(() => SelectedImageSortOption);
                    break;
                case EventId.kImageSortIsDirty:
                    IsImageSortDirty = _uiConfigurationEventGroup.IsImageSortDirty.Data;
                    break;
                // The visibility getters combine local flags or program options with the group's
                // show flags, so all of them are re-announced whichever flag changed.
                case EventId.kShowOptions:
                    NotifyOfPropertyChange(() => ShowCopyRecipe);
                    NotifyOfPropertyChange(() => ShowProcessRecipe);
                    NotifyOfPropertyChange(() => ShowExternalDrives);
                    NotifyOfPropertyChange(() => ShowCamera);
                    NotifyOfPropertyChange(() => ShowThumbnailSizeButtons);
                    NotifyOfPropertyChange(() => ShowDestinationDirectory);
                    NotifyOfPropertyChange(() => IsThumbnailSizeVisible);
                    break;
                case EventId.kThumbnailWidth:
                    UpdateThumbnailButtons();
                    // Other listeners handle this event.
                    break;
                case EventId.kShowAutoScroll:
                    NotifyOfPropertyChange(() => IsAutoScrollVisible);
                    break;
                case EventId.kAutoScroll:
                    NotifyOfPropertyChange(() => AutoScroll);
                    break;
            }
        }

        /// <summary>
        /// Enables the buttons against the same bounds the click handlers clamp to: at width 160
        /// decrease is off, at 640 increase is off, and at 400 both are on.
        /// </summary>
        private void UpdateThumbnailButtons()
        {
            var width = _uiConfigurationEventGroup.ThumbnailWidth.Data;
            IsDecreaseEnabled = width > 160;
            IsIncreaseEnabled = width < 640;
            NotifyOfPropertyChange(() => IsDecreaseEnabled);
            NotifyOfPropertyChange(() => IsIncreaseEnabled);
        }

        public bool IsDecreaseEnabled { get; private set; }

        public bool IsIncreaseEnabled { get; private set; }

        /// <summary>
        /// Steps the shared width down by 50 but not below 160, so 180 becomes 160 rather than 130;
        /// button states are refreshed through the kThumbnailWidth subscription, not here.
        /// </summary>
        public void OnDecreaseThumbnailSize()
        {
            var width = _uiConfigurationEventGroup.ThumbnailWidth.Data;
            width = Math.Max(width - _thumbnailWidthStep, 160);
            _uiConfigurationEventGroup.ThumbnailWidth.Data = width;
        }

        /// <summary>
        /// Steps the shared width up by 50, capped at 640, so 600 becomes 640.
        /// </summary>
        public void OnIncreaseThumbnailSize()
        {
            var width = _uiConfigurationEventGroup.ThumbnailWidth.Data;
            width = Math.Min(width + _thumbnailWidthStep, 640);
            _uiConfigurationEventGroup.ThumbnailWidth.Data = width;
        }

        public void OnGoBack()
        {
            // Does nothing when no handler is attached.
            GoBackEvent?.Invoke();
        }

        public event Action GoBackEvent;

        public void OnGoToCamera()
        {
            GoToCameraEvent?.Invoke();
        }

        public event Action GoToCameraEvent;

        public void OnPreviewProcessRecipes()
        {
        }

        /// <summary>
        /// Marks the routed event handled so it stops bubbling to enclosing menu items, then
        /// applies the clicked option. The option's Type string decides whether it replaces the
        /// sort key or the sort direction; other types, and sources that are not a menu item with a
        /// MenuOptionModel data context, are ignored.
        /// </summary>
        public void OnSortOptionsMenuItemClicked(ActionExecutionContext context)
        {
            if (context.EventArgs is System.Windows.RoutedEventArgs routedEventArgs)
            {
                routedEventArgs.Handled = true;
            }

            if (context.Source is System.Windows.Controls.MenuItem menuItem &&
                menuItem.DataContext is MenuOptionModel option)
            {
                if (option.Type == "ImageSortOption")
                {
                    SelectedImageSortOption = option;
                }
                else if (option.Type == "ListSortDirection")
                {
                    SelectedImageSortDirection = option;
                }
            }
        }


        public bool IsGoBackEnabled
        {
            get => _isGoBackEnabled;
            set => Set(ref _isGoBackEnabled, value);
        }

        public bool IsGoBackVisible
        {
            get => _isGoBackVisible;
            set => Set(ref _isGoBackVisible, value);
        }

        public bool IsSortVisible
        {
            get => _isSortVisible;
            set => Set(ref _isSortVisible, value);
        }

        /// <summary>
        /// True only when both the flag set through this property and the group's thumbnail size
        /// show flag are true; the setter announces its own flag, kShowOptions announces the
        /// group's.
        /// </summary>
        public bool IsThumbnailSizeVisible
        {
            get => _isThumbnailSizeVisible && _uiConfigurationEventGroup.InfoBarShowThumbnailSize.Data;
            set => Set(ref _isThumbnailSizeVisible, value);
        }

        public bool IsAutoScrollVisible => _uiConfigurationEventGroup.InfoBarShowAutoScroll.Data;

        /// <summary>
        /// Stored only in the group; the setter notifies directly, and changes made elsewhere
        /// arrive as kAutoScroll.
        /// </summary>
        public bool AutoScroll
        {
            get => _uiConfigurationEventGroup.AutoScroll.Data;
            set
            {
                _uiConfigurationEventGroup.AutoScroll.Data = value;
                NotifyOfPropertyChange(() => AutoScroll);
            }
        }

        public string AutoScrollText => Strings.Lookup("Generic", "Auto Scroll");

        public string AutoScrollToolTip => Strings.Lookup("Generic", "Automatically scroll to added images");

        /// <summary>
        /// Go-back enabled, sort visible and thumbnail size visible start off; the other visibility
        /// and enabled flags start on.
        /// </summary>
        private bool _isGoBackVisible = true;
        private bool _isGoBackEnabled;
        private bool _isProcessRecipeEnabled = true;
        private bool _isSortVisible;
        private bool _isThumbnailSizeVisible;
        private bool _isImageSortDirty;
        private bool _isEnabled = true;
        private bool _showExternalDrives = true;
        private bool _showCamera = true;
        private bool _enableMultipleRecipes = true;
        private UiConfigurationEventGroup _uiConfigurationEventGroup;
        private DataEventDispatcher _dataEventDispatcher;
        private string _noOfImagesText;
        private string _noOfImagesInQueueText;
        /// <summary>
        /// The display list always holds one more entry than the id list, the trailing editor
        /// entry, and the index setter relies on that offset.
        /// </summary>
        private List<ProcessRecipeDisplayItem> _processRecipeList = [];
        private List<Guid> _processRecipeIds = [];
        private string _destinationPathExample = string.Empty;
        private string _destinationRoot = string.Empty;
        private bool _isProcessingEnabled = true;

        public void OnUpdateFromQueue()
        {
            // Starts the flush and returns without waiting for it to finish.
            _imageFileManager.FlushQueuedImagesAsync();
        }

        /// <summary>
        /// Only queue count changes matter: with 3 queued the text reads (3 In Queue), and with
        /// none it is empty, which also hides the update-from-queue button.
        /// </summary>
        private void OnImageFileManagerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(ImageFileManager.QueuedImageCount))
            {
                var count = _imageFileManager.QueuedImageCount;
                NoOfImagesInQueueText = count > 0 ? $"({count} In Queue)" : string.Empty;
                // Always notify the UI that ShowUpdateFromQueueButton has changed
                NotifyOfPropertyChange(nameof(ShowUpdateFromQueueButton));
            }
        }

        public string DecreaseThumbnailSizeToolTip => Strings.Lookup("Generic", "Decrease thumbnail size");

        public string IncreaseThumbnailSizeToolTip => Strings.Lookup("Generic", "Increase thumbnail size");

        public bool IsProcessRecipeEnabled
        {
            get => _isProcessRecipeEnabled;
            set => Set(ref _isProcessRecipeEnabled, value);
        }

        public string DestinationPathExampleToolTip => "Output directory:\n" + DestinationPathExample;

        public string DestinationPathExample
        {
            get => _destinationPathExample;
            set
            {
                // The tooltip is built from this value, so it is re-announced with it.
                Set(ref _destinationPathExample, value);
                NotifyOfPropertyChange(nameof(DestinationPathExampleToolTip));
            }
        }

        public bool IsOpenInExplorerEnabled
        {
            get => _isOpenInExplorerEnabled;
            set => Set(ref _isOpenInExplorerEnabled, value);
        }

        public List<ProcessRecipeDisplayItem> ProcessRecipeList => _processRecipeList;

        private int _selectedProcessRecipeIndex;
        public int SelectedProcessRecipeIndex // only used for the process recipe control.
        {
            get => _selectedProcessRecipeIndex;
            set
            {
                // The editor entry sits one past the last recipe id, so with three recipes an
                // index of 3 opens the editor; the stored index stays as it was, and the later
                // notification makes the control re-read the previous selection.
                if (value >= _processRecipeList.Count - 1) // they clicked "Edit Process Recipes"
                {
                    // Delay the index set until we return to the dispatcher, so hovering over menu
                    // items doesn't cause it to lose it's 'open' state because of reentrancy
                    // like we would get if we set the index here.
                    System.Windows.Threading.Dispatcher.CurrentDispatcher.InvokeAsync(async () =>
                    {
                        await Task.Delay(1);
                        NotifyOfPropertyChange(nameof(SelectedProcessRecipeIndex));
                        OpenProcessRecipeEditor();
                    });
                }
                else if (value >= 0 && value < _processRecipeIds.Count)
                {
                    // Indexes outside the recipe range are ignored; a real change stores the
                    // matching id in the group and rebuilds list and preview.
                    if (Set(ref _selectedProcessRecipeIndex, value))
                    {
                        _uiConfigurationEventGroup.SelectedProcessRecipe.Data = _processRecipeIds[value];
                        UpdateProcessList();
                        UpdateDestinationPath();
                    }
                }
            }
        }

        /// <summary>
        /// Opens Explorer with the destination root selected; a failure to start it is logged as a
        /// warning and not rethrown.
        /// </summary>
        public void OnOpenInExplorer()
        {
            try
            {
                var directoryName = _destinationRoot;
                System.Diagnostics.Process.Start("explorer.exe", $"/select,\"{directoryName}\"");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Could not open explorer in folder {_destinationRoot}. " + ex.Message);
            }
        }

        public void OnOpenFileTokenDialog()
        {
            _openFileTokenDialog();
        }

        /// <summary>
        /// ShowDialogAsync is started and this returns without waiting for the dialog to close.
        /// </summary>
        private void OpenProcessRecipeEditor()
        {
            _editProcessRecipesViewModel.Initialize();
            _windowManager.ShowDialogAsync(_editProcessRecipesViewModel);
        }

        public List<MenuOptionModel> ImageSortOptionsList
        {
            get => _uiConfigurationEventGroup.ImageSortOptions;
            set => _uiConfigurationEventGroup.ImageSortOptions = value;
        }

        /// <summary>
        /// Expects a non-null option from ImageSortOptions: every option is unchecked and then the
        /// given one checked, so the menu shows a single tick. The choice is stored in the group,
        /// and the tooltip and update-sort visibility, which depend on it, are re-announced.
        /// </summary>
        public MenuOptionModel SelectedImageSortOption
        {
            get => _uiConfigurationEventGroup.SelectedImageSortOption;
            set
            {
                MenuOptionModel model = value;
                foreach (MenuOptionModel item in _uiConfigurationEventGroup.ImageSortOptions)
                {
                    item.IsChecked = false;
                }

                model.IsChecked = true;

                _uiConfigurationEventGroup.SelectedImageSortOption = model;
                NotifyOfPropertyChange(nameof(SelectedImageSortOption));
                NotifyOfPropertyChange(nameof(TooltipSortingBy));
                NotifyOfPropertyChange(nameof(UpdateSortIsVisible));
            }
        }

        public bool IsImageSortDirty
        {
            get => _isImageSortDirty;
            set
            {
                // Only a real change re-announces UpdateSortIsVisible, which depends on this flag.
                if (Set(ref _isImageSortDirty, value))
                {
                    NotifyOfPropertyChange(nameof(UpdateSortIsVisible));
                }
            }
        }

        /// <summary>
        /// The update-sort button shows only for sort options whose Value is Quality or Processed,
        /// and only while the sort is dirty; every other option hides it.
        /// </summary>
        public bool UpdateSortIsVisible =>
            _uiConfigurationEventGroup.SelectedImageSortOption.Value switch
            {
                nameof(ImageSortOption.Quality) or nameof(ImageSortOption.Processed) => IsImageSortDirty,
                _ => false
            };

        public void UpdateImageSorting()
        {
            // Bumps a counter in the group; the value carries no meaning here beyond having
            // changed.
            _uiConfigurationEventGroup.UpdateImageSorting.Data++;
        }

        /// <summary>
        /// Joins the direction label and then the option label after a fixed prefix; both
        /// selections are read from the group.
        /// </summary>
        public string TooltipSortingBy => "Sorting Images by " + SelectedImageSortDirection.Label + " " + SelectedImageSortOption.Label;

        public List<MenuOptionModel> ImageSortDirectionsList
        {
            get => _uiConfigurationEventGroup.ImageSortDirections;
            set => _uiConfigurationEventGroup.ImageSortDirections = value;
        }

        /// <summary>
        /// Same single-tick rule as SelectedImageSortOption; only the tooltip depends on direction,
        /// so UpdateSortIsVisible is not re-announced.
        /// </summary>
        public MenuOptionModel SelectedImageSortDirection
        {
            get => _uiConfigurationEventGroup.SelectedImageSortDirection;
            set
            {
                MenuOptionModel model = value;

                foreach (MenuOptionModel item in _uiConfigurationEventGroup.ImageSortDirections)
                {
                    item.IsChecked = false;
                }

                model.IsChecked = true;

                _uiConfigurationEventGroup.SelectedImageSortDirection = model;
                NotifyOfPropertyChange(nameof(SelectedImageSortDirection));
                NotifyOfPropertyChange(nameof(TooltipSortingBy));
            }
        }

        public PreviewControlViewModel PreviewControlViewModel { get; set; }
        public ProcessControlViewModel ProcessControlViewModel { get; set; }

        public string NoOfImagesText
        {
            get => _noOfImagesText;
            set => Set(ref _noOfImagesText, value);
        }

        public bool IsEnabled
        {
            get => _isEnabled;
            set => Set(ref _isEnabled, value);
        }

        public string NoOfImagesInQueueText
        {
            get => _noOfImagesInQueueText;
            set => Set(ref _noOfImagesInQueueText, value);
        }

        /// <summary>
        /// Derived from the queue text, so OnImageFileManagerPropertyChanged announces it rather
        /// than the text setter.
        /// </summary>
        public bool ShowUpdateFromQueueButton => !string.IsNullOrEmpty(NoOfImagesInQueueText);

        public bool ShowExternalDrives
        {
            // True only when the local flag and the group's cards show flag are both true.
            get => _showExternalDrives && _uiConfigurationEventGroup.InfoBarShowCards.Data;
            set => Set(ref _showExternalDrives, value);
        }

        public bool ShowCamera
        {
            // True only when the local flag and the group's camera show flag are both true.
            get => _showCamera && _uiConfigurationEventGroup.InfoBarShowCamera.Data;
            set => Set(ref _showCamera, value);
        }

        /// <summary>
        /// Hidden whenever processing is disabled in program options, whatever the show flag says.
        /// </summary>
        public bool ShowDestinationDirectory => _isProcessingEnabled && _uiConfigurationEventGroup.InfoBarShowDestinationDirectory.Data;

        public bool IsPreviewOrProcessControlVisible => PreviewControlViewModel != null || ProcessControlViewModel != null;

        public bool ShowCopyRecipe => _uiConfigurationEventGroup.InfoBarShowCopyRecipe.Data;

        /// <summary>
        /// Needs recipe selection enabled in program options as well as the show flag.
        /// </summary>
        public bool ShowProcessRecipe => _enableMultipleRecipes && _uiConfigurationEventGroup.InfoBarShowProcessRecipe.Data;

        public string ProcessRecipeTitle { get; set; } = Strings.Lookup("Generic", "Process Recipe:");

        public string SortTitle { get; set; } = Strings.Lookup("Generic", "Sort");

        public string UpdateSortTitle { get; set; } = Strings.Lookup("Generic", "Update Sort");

        public string CopyRecipeToolTip { get; set; } = Strings.Lookup("Generic", "Selected Copy Recipe");

        public string ProcessRecipeToolTip { get; set; } = Strings.Lookup("Generic", "Selected Process Recipe") + "\n" +
                                                           Strings.Lookup("Generic", "Can be edited when an image is opened") + "\n\n" +
                                                           Strings.Lookup("Generic", "Factory recipes are in bold and cannot be changed");

        public string DestinationTitle { get; set; } = Strings.Lookup("Generic", "Destination:");

        private readonly ImageFileManager _imageFileManager;

        private readonly IWindowManager _windowManager;
        private readonly EditProcessRecipesViewModel _editProcessRecipesViewModel;
        private readonly Action _openFileTokenDialog;
        private bool _isOpenInExplorerEnabled;
        /// <summary>
        /// Amount each thumbnail button click changes the width by, in the same units as the 160 to
        /// 640 bounds.
        /// </summary>
        private const int _thumbnailWidthStep = 50;
    }
}
