/*
 * Backs the output file path dialog, which edits a working copy of a process recipe so that
 * changes reach the caller only on save. SetRecipeItem must run before the other members are used:
 * it copies the caller's recipe into the working one and takes the file and folder name builders,
 * whose example strings drive the destination example. A default recipe is read as JSON from a
 * shared string data event at construction and again whenever that event fires. Save as default
 * writes the working output settings back there, and Load default copies them in. A window message
 * hook suppresses title bar double-clicks.
 */
using System;
using System.Text.Json;
using System.Windows;
using System.Windows.Interop;
using EngineUtils;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiTitleBar;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.KeyboardManager;
using InSight.Process;
using System.ComponentModel;

namespace InSight.TokenPathBuildingService.Ui
{
    class OutputFilePathDialogViewModel
        : UiWindow, IDataEventHandler
    {
        #region LocalizedText
        /// <summary>
        /// Localized labels are looked up once, when the dialog is created.
        /// </summary>
        public string BrowseText { get; set; } = Strings.Lookup("Generic", "Browse...");

        public string PlaceWithSourceFilesText { get; set; } = Strings.Lookup("Generic", "Place in folder next to IIQ files");

        public string ExampleText { get; set; } = Strings.Lookup("Generic", "Example:");
        #endregion
        private string _fileNameExample;
        private string _folderNameExample;

        /// <summary>
        /// Shared JSON text of the default recipe, read at construction and in HandleDataEvent, and
        /// written by OnSaveAsDefault and OnTest.
        /// </summary>
        private readonly DataEvent<string> _defaultOutputFileSerialized;
        /// <summary>
        /// The caller's recipe; only OnSave writes into it.
        /// </summary>
        private ProcessRecipeItem _recipeItem;
        private ProcessRecipeItem _defaultRecipe;
        /// <summary>
        /// Edits land here; OnSave copies them to _recipeItem, while closing or cancelling drops
        /// them.
        /// </summary>
        private ProcessRecipeItem _workingRecipe;

        public OutputFilePathDialogViewModel(
            IPreviewKeyboardHandler previewKeyboardHandler,
            ProgramOptions programOptions,
            DataEvent<string> defaultOutputFileSerialized
        ) : base("OutputFilePathDialog", "Output File Path", previewKeyboardHandler)
        {
            IsPlaceOutputFilesWithSourceFilesVisible = programOptions.EnablePlacingOutputfilesNextToSourceFiles;

            _defaultOutputFileSerialized = defaultOutputFileSerialized;
            // The dispatcher is built on the creating thread's WPF dispatcher at normal priority,
            // and the subscription uses kOutputFileRecipeChanged as the client id that
            // HandleDataEvent switches on.
            var dispatcher = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher, System.Windows.Threading.DispatcherPriority.Normal);
            _defaultOutputFileSerialized.Subscribe(dispatcher, (int)EventId.kOutputFileRecipeChanged);
            

            var processRecipe = new ProcessRecipe();
            //set defaults incase default settings don't exist or don't have a pictures folder
            var picturesFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures);
            if (string.IsNullOrEmpty(picturesFolder))
            {
                //if we don't somehow have a "My Pictures" folder, we'll place the images on the Desktop folder
                picturesFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop);
            }

            // These defaults survive only when there is no stored JSON or it fails to parse; a
            // successful parse replaces the whole recipe.
            processRecipe.DestinationRootDirectory = picturesFolder;
            processRecipe.PlaceOutputFilesWithSourceFiles = false;

            try
            {
                if (string.IsNullOrEmpty(_defaultOutputFileSerialized.Data) == false)
                {
                    processRecipe = JsonSerializer.Deserialize<ProcessRecipe>(_defaultOutputFileSerialized.Data!);
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogWarning("Unable to get default process recipe. Exception: " + ex.Message);
            }
            _defaultRecipe = new ProcessRecipeItem(processRecipe!, null, null, null);
            // Starts empty and is filled from the caller's recipe in SetRecipeItem.
            _workingRecipe = new ProcessRecipeItem(new ProcessRecipe(), null, null, null);
        }

        protected override void OnViewAttached(object view, object context)
        {
            base.OnViewAttached(view, context);
            if (view is OutputFilePathDialogView win)
            {
                // The window handle needed for the message hook exists only once the source is
                // initialized.
                win.SourceInitialized += SourceInitialized;
            }
        }
        protected override void OnViewLoaded(object view)
        {
            // The title bar's close action goes through OnClose, which cancels without saving.
            TitleBar = new TitleBarViewModel(this, ()=>OnClose());
            NotifyOfPropertyChange(nameof(TitleBar));
            base.OnViewLoaded(view);
        }
        void SourceInitialized(object? sender, System.EventArgs e)
        {
            var hSource = HwndSource.FromHwnd(new WindowInteropHelper(Window).Handle);
            hSource?.AddHook(WndProc);
        }

        int WM_NCLBUTTONDBLCLK = 0xA3; //left mouse button double click on the title bar, we will deliberately ignore this on this window
        public TitleBarViewModel TitleBar { get; private set; }

        IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // Marking the message handled keeps the default double-click action from running for
            // this window; the return value is then zero.
            if (msg == WM_NCLBUTTONDBLCLK) handled = true;
            return IntPtr.Zero;
        }

        public void SetRecipeItem(IRecipeItem recipeItem)
        {
            if (recipeItem is ProcessRecipeItem pri)
            {
                _recipeItem = pri;
                // DeepCopy gets the working recipe as its argument here and OnSave makes the
                // reverse call, so editing happens on a separate copy.
                _recipeItem.Recipe.DeepCopy(_workingRecipe.Recipe);
            }
            else
            {
                Logger.LogError("OutputFilePathDialogViewModel.SetRecipeItem: recipeItem is not a ProcessRecipeItem");
                // On a wrong type the builders and example strings are left as they were.
                return;
            }

            FileNameBuildingViewModel = recipeItem.FileNameBuildingViewModel;
            // The lambda reaches the dialog through its second parameter instead of capturing
            // this.
            WeakEventHandler.PropertyChanged(FileNameBuildingViewModel.Service, this, (service, recipe, args) => recipe.OnFileNameServicePropertyChanged(args));

            FolderNameBuildingViewModel = recipeItem.FolderNameBuildingViewModel;
            WeakEventHandler.PropertyChanged(FolderNameBuildingViewModel.Service, this,
                (service, recipe, args) => recipe.OnFolderNameServicePropertyChanged(args));

            _fileNameExample = FileNameBuildingViewModel.Service.ExampleString;
            _folderNameExample = FolderNameBuildingViewModel.Service.ExampleString;

            NotifyOfPropertyChange(nameof(FileNameBuildingViewModel));
            NotifyOfPropertyChange(nameof(FolderNameBuildingViewModel));

            NotifyOfPropertyChange(nameof(IsOutputRootDestIsVisible)); // for visibility
            // Needs both builders assigned above, since it reads their example strings.
            UpdateExample();
        }

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch (clientId)
            {
                case (int)EventId.kOutputFileRecipeChanged:  // when static default recipe data has changed
                    try
                    {
                        if (!string.IsNullOrEmpty(_defaultOutputFileSerialized.Data))
                        {
                            // A parse failure keeps the previous default.
                            var recipe = JsonSerializer.Deserialize<ProcessRecipe>(_defaultOutputFileSerialized.Data);
                            _defaultRecipe = new ProcessRecipeItem(recipe!, null, null, null);
                        }
                    }
                    catch (System.Exception ex)
                    {
                        Logger.LogWarning("Unable to get default process recipe. Exception: " + ex.Message);
                    }
                    break;
            }

        }

        #region Text Inputs
        public string RootPath
        {
            get => _workingRecipe.DestinationRootDirectory; 
            set
            {
                _workingRecipe.DestinationRootDirectory = value;
                // The setter does not refresh the example; OnBrowse calls UpdateExample itself
                // after setting it.
                NotifyOfPropertyChange("RootPath");
            }
        }

        public string Example => _workingRecipe.DestinationPathExample;

        public bool IsPlaceOutputFilesWithSourceFilesVisible { get; private set; }

        public bool IsOutputRootDestIsVisible { get => true; } 
        #endregion

        #region Toggles
        public bool PlaceOutputFilesWithSourceFiles
        {
            // Reports false whenever program options hide the option, whatever the working recipe
            // stores.
            get => IsPlaceOutputFilesWithSourceFilesVisible == false ? false : _workingRecipe.PlaceOutputFilesWithSourceFiles;
            set
            {
                _workingRecipe.PlaceOutputFilesWithSourceFiles = value;
                NotifyOfPropertyChange("PlaceOutputFilesWithSourceFiles");
                UpdateExample();
            }
        }
        #endregion
        #region Views
        public FileNameBuildingViewModel FileNameBuildingViewModel { get; private set; }
        public FileNameBuildingViewModel FolderNameBuildingViewModel { get; private set; }
        #endregion

        #region Methods
        public void OnBrowse()
        {
            // Select output directory
            using (var dlg = new System.Windows.Forms.FolderBrowserDialog())
            {
                // The dialog opens at the current root, and only OK changes it.
                dlg.SelectedPath = RootPath;
                var res = dlg.ShowDialog();
                if (res == System.Windows.Forms.DialogResult.OK)
                {
                    // Set output directory text box
                    RootPath = dlg.SelectedPath;
                    UpdateExample();
                }
            }
        }

        public event Action? OnCloseEvent;
        public void OnClose()
        {
            OnCancel();
        }

        public void OnSave()
        {
            // Copies edits into the caller's recipe, updates it, raises OnCloseEvent and closes;
            // OnCloseEvent is raised only on this path.
            _workingRecipe.Recipe.DeepCopy(_recipeItem.Recipe);
            _recipeItem.Update();
            OnCloseEvent?.Invoke();
            TryCloseAsync();
        }

        public void OnSaveAsDefault()
        {
            // Only output settings are copied into the default before it is serialized to the
            // shared data; on a serialization error the shared data is left as it was.
            ProcessRecipeManager.CopyOutputSettings(_workingRecipe.Recipe, _defaultRecipe.Recipe);
            try
            {
                var defaultSettings = JsonSerializer.Serialize(_defaultRecipe.Recipe);
                _defaultOutputFileSerialized.Data = defaultSettings;
            }
            catch (System.Exception ex)
            {
                Logger.LogWarning("Unable to save default process recipe. Exception: " + ex.Message);
            }
        }

        public void OnLoadDefault()
        {
            // The reverse copy; the notifications below refresh bindings that change with the
            // loaded settings.
            ProcessRecipeManager.CopyOutputSettings(_defaultRecipe.Recipe, _workingRecipe.Recipe);
            UpdateExample();
            // for visibility
            NotifyOfPropertyChange(() => IsPlaceOutputFilesWithSourceFilesVisible);
            NotifyOfPropertyChange(() => IsOutputRootDestIsVisible); 
            NotifyOfPropertyChange(() => PlaceOutputFilesWithSourceFiles);
            NotifyOfPropertyChange(() => RootPath);
        }

        public void OnCancel()
        {
            TryCloseAsync();
        }

        public void OnTest()
        {
            // Both the constructor and HandleDataEvent skip empty data, so a later dialog starts
            // from the built-in Pictures or Desktop defaults, and an open one keeps its last
            // parsed default.
            _defaultOutputFileSerialized.Data = "";
        }
        #endregion

        //update example when the service updates its example
        private void OnFileNameServicePropertyChanged(PropertyChangedEventArgs args)
        {
            // Any property change on either builder's service recomputes the example.
            UpdateExample();
        }

        private void OnFolderNameServicePropertyChanged(PropertyChangedEventArgs args)
        {
            UpdateExample();
        }

        private void UpdateExample()
        {
            _fileNameExample = FileNameBuildingViewModel.Service.ExampleString;
            _folderNameExample = FolderNameBuildingViewModel.Service.ExampleString;

            // The working recipe recomputes the destination example that Example exposes.
            _workingRecipe.UpdateExampleDestination();
            NotifyOfPropertyChange(nameof(Example));
        }

        private enum EventId
        {
            /// <summary>
            /// Client id for the default recipe subscription.
            /// </summary>
            kOutputFileRecipeChanged = 0,
        }
    }
}
