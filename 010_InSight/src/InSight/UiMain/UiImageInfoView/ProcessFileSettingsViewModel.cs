/*
 * Binds a settings panel to the currently selected process recipe and writes edits back through
 * the recipe manager. Changes to the recipe list and the selection arrive as data events and
 * rebuild the ProcessRecipeItem wrapper only when the selected recipe object differs.
 * OnRecipeUpdated compares each edit against a snapshot to skip redundant writes. While the
 * output-path token dialog is open, writes are held back, and closing the dialog sends the current
 * recipe through the same path. The JPEG quality slider is driven by a separate data event that is
 * kept in step with the selected item.
 */
using System;
using System.Linq;
using Caliburn.Micro;
using InSight.EventGroups;
using InSight.Process;
using InSight.TokenPathBuildingService.Ui;
using InSight.UiSettings.DataObjectSettings;
using P1Infrastructure;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataObjects;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain.UiImageInfoView
{
    class ProcessFileSettingsViewModel : PropertyChangedBase, IDataEventHandler
    {
        /// <summary>
        /// These labels are localized once at construction under the "Generic" group, with the
        /// English text serving as the lookup key.
        /// </summary>
        public string DestinationTitle { get; set; } = Strings.Lookup("Generic", "Destination:");
        public string OverwriteModeTitle { get; set; } = Strings.Lookup("Generic", "If file already exists:");
        public string FormatTitle { get; set; } = Strings.Lookup("Generic", "Format:");
        public string JpegTitle { get; set; } = Strings.Lookup("Generic", "Jpeg Related Settings:");
        public string JpegQuality { get; set; } = Strings.Lookup("Generic", "Quality:");
        public string JpegIncludeMetricCalibrationTitle { get; set; } = Strings.Lookup("Generic", "Include Metric Calibration:");
        public string JpegIncludeDistortionParametersTitle { get; set; } = Strings.Lookup("Generic", "Distortion Parameters:");
        public string JpegOverwriteFocalLengthTitle { get; set; } = Strings.Lookup("Generic", "Include Corrected Focal Length:");
        public string TiffTitle { get; set; } = Strings.Lookup("Generic", "Tiff Related Settings:");
        public string OutputFormatTitle { get; set; } = Strings.Lookup("Generic", "Output Format:");

        public BindableCollection<ProcessRecipeItem> RecipeList { get; } = new BindableCollection<ProcessRecipeItem>();

        /// <summary>
        /// These client ids are cast to int for Subscribe and cast back in HandleDataEvent, so
        /// their values must stay distinct.
        /// </summary>
        private enum EventId
        {
            kRecipeList,
            kSelectedRecipe,
            kJpegQuality,
        }

        /// <summary>
        /// Holds the value edited by the quality slider and carries it into
        /// SelectedRecipeItem.JpegQuality.
        /// </summary>
        DataEvent<int> _jpegQualityDataEvent = new DataEvent<int>("JpegQuality", 80, 0, 100);

        public ProcessFileSettingsViewModel(ProgramOptions programOptions, UiConfigurationEventGroup uiConfigurationEventGroup, IPreviewKeyboardHandler keyboardHandler, IWindowManager windowManager, ProcessRecipeManager processRecipeManager)
        {
            _uiConfigurationEventGroup = uiConfigurationEventGroup;
            _windowManager = windowManager;
            _processRecipeManager = processRecipeManager;

            // The dialog is created once and reused on each browse, and its close event ends the
            // hold on writes that OnBrowseTokens sets.
            OutputFilePathDialog = new OutputFilePathDialogViewModel(keyboardHandler, programOptions, uiConfigurationEventGroup.DefaultOutputFileRecipe);
            OutputFilePathDialog.OnCloseEvent += OnTokenDialogClose;

            // Dispatcher.CurrentDispatcher belongs to the thread running this constructor, so
            // subscribed events are delivered to HandleDataEvent on that thread.
            DataEventDispatcher dispatcher = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher, System.Windows.Threading.DispatcherPriority.Normal);
            uiConfigurationEventGroup.ProcessRecipeListChanged.Subscribe(dispatcher, (int)EventId.kRecipeList);
            uiConfigurationEventGroup.SelectedProcessRecipe.Subscribe(dispatcher, (int)EventId.kSelectedRecipe);
            _jpegQualityDataEvent.Subscribe(dispatcher, (int)EventId.kJpegQuality);

            // Wraps the quality event in a numeric row with a step of 1 and a slider, which the
            // view reaches through JpegQualityControl.
            var jpegQualityDialogRow = new SettingsNumericViewModel<int>(new NumericDataObject<int>(Strings.Lookup("Generic", "Quality"), _jpegQualityDataEvent)
            {
                StepValue = 1,
            })
            {
                ShowSlider = true,
            };

            JpegQualityControl = jpegQualityDialogRow;

            // Runs once up front so an already selected recipe is shown without waiting for an
            // event.
            UpdateSelectedRecipe();
        }

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            var eventId = (EventId)clientId;

            switch (eventId)
            {
                // Both events take the same path, since either one may change what
                // GetSelectedProcessRecipe returns.
                case EventId.kRecipeList:
                case EventId.kSelectedRecipe:
                    UpdateSelectedRecipe();
                    break;

                case EventId.kJpegQuality:
                    // A change to the quality writes straight into the recipe item. This applies
                    // only once an item has been selected, which the constructor's call to
                    // UpdateSelectedRecipe may not achieve when no recipe is selected.
                    if (SelectedRecipeItem != null)
                    {
                        SelectedRecipeItem.JpegQuality = _jpegQualityDataEvent.Data;
                    }
                    break;
            }
        }

        private void UpdateSelectedRecipe()
        {
            // When nothing is selected and no item exists yet, both sides of the check below are
            // null, so no item is built and SelectedRecipeItem stays null.
            var recipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();

            // NOTE recipes should never change once captured
            if (recipe != SelectedRecipeItem?.Recipe)
            {
                // The item receives the edit callback, the name check, and a list of the recipes
                // taken at this moment, so later list changes reach it only when a new item is
                // built.
                SelectedRecipeItem = new ProcessRecipeItem(recipe, (x) => OnRecipeUpdated(x), _uiConfigurationEventGroup.ProcessRecipeList.ToList(), (x) => ValidateName(x));
                // Pushes the new item's quality into the slider so the control shows this recipe's
                // value.
                _jpegQualityDataEvent.Data = SelectedRecipeItem.JpegQuality;
                // The snapshot becomes the baseline that OnRecipeUpdated compares later edits
                // against.
                _recipeSnapshot = recipe?.DeepCopy();
            }
        }

        public PropertyChangedBase JpegQualityControl { get; private set; }

        /// <summary>
        /// Passed to each ProcessRecipeItem as its name check, while uniqueness itself is decided
        /// by the recipe manager.
        /// </summary>
        private bool ValidateName(ProcessRecipe recipe)
        {
            return _processRecipeManager.IsRecipeNameUnique(recipe);
        }

        /// <summary>
        /// Renames the given recipe through the recipe manager
        /// </summary>
        /// <param name="recipe">The recipe to rename</param>
        /// <param name="oldName">The old recipe's name</param>
        /// <param name="newName">The new recipe's name</param>
        public void RenameRecipe(ProcessRecipe recipe, string oldName, string newName)
        {
            // A null recipe is ignored rather than forwarded to the manager.
            if (recipe == null)
            {
                return;
            }

            _processRecipeManager.RenameRecipe(recipe, oldName, newName);
        }

        // This rename won't be called since we handle rename events in our ProcessRecipeItem
        public void RenameRecipe(string oldName, string newName)
        {
            Logger.LogWarning("Renaming not supported - and should never happen here");
        }

        /// <summary>
        /// Event called by generic settings data object when a row value changes
        /// </summary>
        public void OnRecipeUpdated(ProcessRecipe recipe)
        {
            // OnTokenDialogClose clears this flag and then calls back here with the current
            // recipe, so held edits are written once.
            if (_isTokenDialogOpen)
            {
                // don't save until dialog closes
                return;
            }

            // When there is no snapshot, this check is skipped and the recipe is written.
            if (_recipeSnapshot != null && recipe == _recipeSnapshot)
            {
                // prevent unneeded writes
                return;
            }

            // The snapshot is taken before the write so that a following identical update returns
            // early.
            _recipeSnapshot = recipe?.DeepCopy();

            _processRecipeManager.WriteRecipe(recipe, false);
        }

        public OutputFilePathDialogViewModel OutputFilePathDialog { get; }

        public ProcessRecipeItem SelectedRecipeItem
		{
			get => _selectedRecipeItem;
			set => Set(ref _selectedRecipeItem, value);
		}

        public void OnBrowseTokens()
        {
            // Setting this before the dialog opens makes any OnRecipeUpdated call during the
            // dialog return without writing.
            _isTokenDialogOpen = true;
            // The dialog edits the same item instance that this panel shows.
            OutputFilePathDialog.SetRecipeItem(SelectedRecipeItem);
            _windowManager.ShowDialogAsync(OutputFilePathDialog);
        }

        private void OnTokenDialogClose()
        {
            _isTokenDialogOpen = false;
            OnRecipeUpdated(SelectedRecipeItem?.Recipe);
        }

        /// <summary>
        /// Set in OnBrowseTokens and cleared in OnTokenDialogClose.
        /// </summary>
        private bool _isTokenDialogOpen;
        private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
		private readonly IWindowManager _windowManager;
        private readonly ProcessRecipeManager _processRecipeManager;
		private ProcessRecipeItem _selectedRecipeItem;
		/// <summary>
		/// Holds the recipe state as last selected or written, and OnRecipeUpdated compares against
		/// it to skip unneeded writes.
		/// </summary>
		private ProcessRecipe _recipeSnapshot;
	}
}
