/*
 * Main-window view model that builds the menu bar and owns the page view models: thumbnails,
 * single image, camera or aerial, settings, help, about, copy and the debug pages. It switches
 * between these pages using a back stack. The constructor wires its collaborators: configuration
 * and project data events go to HandleDataEvent, and processing, card, camera, copy and
 * registration events go to handlers that update properties, help text, output-drive warnings and
 * menu enabling. Every page change goes through the Contents setter, which hides the old page,
 * shows the new one and refuses non-thumbnail pages while a project is processing. Menus are moved
 * into the real view only in OnViewLoaded, and every close request passes through
 * CheckBeforeTermination before the terminate callback runs.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using P1Infrastructure.Diagnostics;
using P1Infrastructure.Logging;
using InSight.CardDetect;
using InSight.CardDetect.Abstract;
using InSight.Definitions;
using InSight.Import;
using InSight.Project.Abstract;
using InSight.UiMain.UiAboutView;
using InSight.UiMain.UiCopyView;
using InSight.UiMain.UiExternalDrive;
using InSight.UiMain.UiHelpView;
using InSight.UiMain.UiImageInfoView;
using InSight.UiMain.UiProgressBar;
using InSight.UiMain.UiProtoTypeView;
using InSight.UiMain.UiSettingsView;
using InSight.UiMain.UiTestView;
using InSight.UiMain.UiThumbnailView;
using InSight.UiStatusBar;
using P1AppRegistration;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Utils;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiResourceMonitor;
using P1WindowsFoundation.UiTitleBar;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;
using Caliburn.Micro;
using InSight.Camera;
using InSight.CaptureManagement;
using InSight.EventGroups;
using InSight.FileManagement;
using InSight.ImageFiles;
using InSight.Process.SideCar;
using InSight.Project;
using InSight.Preview;
using InSight.Process;
using InSight.Test;
using InSight.UiMain.UiAerial;
using InSight.UiMain.UiCamera;
using InSight.UiPerformanceDashboard;
using InSight.Undo;
using Microsoft.Win32;
using Forms = System.Windows.Forms;
using InSight.Calibrations;
using InSight.Camera.Services;
using P1.ImageSdk;
using P1WindowsFoundation;
using P1WindowsFoundation.Utils;
using File = System.IO.File;
using Menu = P1WindowsFoundation.Window.Menu;
using ProgressBar = InSight.UiMain.UiProgressBar.ProgressBar;

namespace InSight.UiMain;

/// <summary>
/// Implements IDataEventHandler so that the subscriptions made in the constructor arrive in
/// HandleDataEvent, tagged with the EventId value given when subscribing.
/// </summary>
internal class MainViewModel : UiWindow, IMenuViewModel, IDataEventHandler
{
    /// <summary>
    /// When true, EditAdjustment returns without opening the image page. It is set while a project
    /// is processing and by the Test menu option of the same name.
    /// </summary>
    private bool _disableImageView;
    private string _statusText;
    /// <summary>
    /// Brushes for the toolbar page buttons. ThumbnailViewBrush, ImageViewBrush and CameraViewBrush
    /// pick between them according to the current Contents.
    /// </summary>
    private readonly Brush _selectedBrush;
    private readonly Brush _unselectedBrush;

    /// <summary>
    /// Ends the program; only CheckBeforeTermination calls it, and only after the copy and
    /// processing checks pass.
    /// </summary>
    private readonly Action _terminate;

    /// <summary>
    /// Assigned in OnViewLoaded. Until then it is null, and SetViewSize does nothing.
    /// </summary>
    private MainView _mainView;

    /// <summary>
    /// Backing field of Contents; assign pages through the property so visibility, the processing
    /// guard and the info-bar flags stay in step.
    /// </summary>
    private MainWindowContents _contents;
    private ThumbnailViewModel _thumbnailViewModel;
    /// <summary>
    /// The test and prototype pages are created only in debug mode and are null otherwise, as is
    /// _testMenu.
    /// </summary>
    private MainWindowContents _testViewModel;
    private MainWindowContents _protoTypeViewModel;
    /// <summary>
    /// At most one of _cameraViewModel and _aerialViewModel is created, chosen by EnableAerial.
    /// Neither exists when no camera manager is supplied.
    /// </summary>
    private CameraViewModel _cameraViewModel;
    private readonly ImageFileManager _imageFileManager;
    private ImageInfoViewModel _imageViewModel;
    private readonly AerialViewModel _aerialViewModel;
    /// <summary>
    /// Back history of pages. GoToViewModel pushes the outgoing page when its PutOnViewStack is
    /// set, OnPreviousView pops it, and ClearGoBackStack empties it.
    /// </summary>
    private Stack<MainWindowContents> _viewModelStack = new Stack<MainWindowContents>();

    /// <summary>
    /// The View &gt; Back item. Wherever the stack changes, its IsEnabled is copied into
    /// InfoBar.IsGoBackEnabled so the menu and the info-bar button agree.
    /// </summary>
    private MenuItem _goBackMenu;
    private bool _allowDrop;

    private readonly IWindowManager _windowManager;
    private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
    private readonly ProjectEventGroup _projectEventGroup;
    /// <summary>
    /// Top-level menus in menu-bar order. OnViewLoaded moves their items into the view, and
    /// BuildShortcutHelpText reads their key bindings from here.
    /// </summary>
    private readonly BindableCollection<Menu> _menuView = new BindableCollection<Menu>();
    /// <summary>
    /// The view's WPF menu, taken in OnViewLoaded and exposed as MainMenu; it stays null until the
    /// view has loaded.
    /// </summary>
    private System.Windows.Controls.Menu _menu;
    private ProgramOptions _programOptions;
    private GlobalKeyboardManager _keyboardHandler;
    private readonly ProjectManager _projectManager;
    private readonly CameraManager _cameraManager;
    private readonly CaptureManager _captureManager;
    private readonly CameraFirmwareService _cameraFirmwareService;
    private readonly CameraTimeSyncService _cameraTimeSyncService;
    private readonly CameraPropertyService _cameraPropertyService;
    private readonly CameraHwTriggerService _cameraHwTriggerService;
    private readonly UndoManager _undoManager;
    /// <summary>
    /// The dispatcher captured by the constructor (the UI thread). Background work such as
    /// CreateResourceMonitor and the status-bar callbacks post their UI updates through it.
    /// </summary>
    private readonly Dispatcher _uiDispatcher;
    /// <summary>
    /// Backing fields of ProcessingProjectInProgress and ProcessingPreviewsInProgress, which
    /// together make up ProcessingInProgress.
    /// </summary>
    private bool _processingProjectInProgress;
    private bool _processingPreviewsInProgress;
    /// <summary>
    /// Processing entry points used by the Process* methods; its distributed manager is kept
    /// separately in _distributedProcessManager.
    /// </summary>
    private ProcessManager _processManager;
    private ProcessRecipeManager _processRecipeManager;
    private PreviewGenerator _previewGenerator;
    private FileCopyManager _fileCopyManager;
    private HelpViewModel _helpViewModel;
    private ShortCutViewModel _shortCutViewModel;

    private AboutViewModel _aboutViewModel;
    private SettingsViewModel _settingsViewModel;
    private CopyViewModel _copyViewModel;

    private Menu _testMenu;
    /// <summary>
    /// Clears StatusText when it ticks. The StatusText setter starts it for non-empty text and
    /// stops it for empty text, so a message stays visible for one interval.
    /// </summary>
    private DispatcherTimer _statusBarTimer;
    /// <summary>
    /// Null unless both a card monitor and a drive helper were passed in. UpdateExternalDrives and
    /// CheckBeforeTermination allow for that.
    /// </summary>
    private readonly ICardMonitor _cardMonitor;
    private readonly ILogicalDriveCardHelper _logicalDriveHelper;

    private readonly TestManager _testManager;

    /// <summary>
    /// Client ids passed when subscribing to data events and cast back in HandleDataEvent. One id
    /// can serve several events; for example, the recipe-list and selected-recipe events share
    /// kProcessRecipesChanged.
    /// </summary>
    private enum EventId
    {
        kIsFilesImported = 0,
        kSelectedThumbnailImageId,
        kProcessRecipesChanged,
        kImportRecipeChanged,
        kShowResourceMonitor,
        kAutomaticallyCreatePreviews,
        kSaveCreatedPreviewsAsJpegs,
        kAutoProcessOnDrop,
        kProcessType,
        kUseDistributedProcessing,
    }

    private readonly DataEventDispatcher _dataEventDispatcher;
    private readonly ProcessController _processController;
    private readonly ProcessControlViewModel _processControlViewModel;
    private readonly DistributedProcessManager _distributedProcessManager;
    /// <summary>
    /// Upper-case drive letters this class has put on the resource monitor's warning list for
    /// output files. The "C" drive added in CreateResourceMonitor is not tracked here.
    /// </summary>
    private readonly List<string> _outputDriveList = new List<string>();
    private bool _isInfoBarVisible;
    /// <summary>
    /// Alarm indicator state driven by OnAlarm from the aerial page.
    /// </summary>
    private bool _isAlarmFlashing;
    private bool _isAlarmVisible;
    private Brush _alarmBrush;
    protected Brush _greenBrush;
    protected Brush _redBrush;
    private string _titleMessage;
    /// <summary>
    /// Test-menu toggles read by ProcessSidecars to build SideCarOptions.
    /// </summary>
    private bool _sideCarStitching;
    private bool _sideCarStacking;
    private RegistrationService _registrationService;
    private Action _openRegisterWindow;
    /// <summary>
    /// Created only when EnableDashboard is set. The dashboard menu entry is added only when it
    /// exists.
    /// </summary>
    private PerformanceDashboardWindowViewModel? _performanceDashboardWindow;

    /// <summary>
    /// Builds the window. Order matters: InfoBar is assigned before the first UpdateExternalDrives
    /// call and before Contents is first set, because both write to it. Menu lambdas that open
    /// pages read their fields when clicked, since most page view models are created after the
    /// menus.
    /// </summary>
    public MainViewModel(string title, ProgramOptions programOptions, GlobalKeyboardManager keyboardHandler,
        IWindowManager windowManager,
        ICardMonitor cardMonitor, ILogicalDriveCardHelper logicalDriveHelper,
        ApplicationVersion version,
        Action terminate, UiConfigurationEventGroup uiConfigurationEventGroup,
        CameraEventGroup cameraEventGroup, P1Infrastructure.DataEventStorage.DataEventStorage cameraSettingsStorage,
        string cameraSettingsStorageGroup,
        ProjectEventGroup projectEventGroup, AdjustmentsEventGroup adjustmentsEventGroup, ProjectManager projectManager,
        ProcessManager processManager, PreviewGenerator previewGenerator,
        FileCopyManager fileCopyManager, CameraManager cameraManager,
        CaptureManager captureManager, CameraFirmwareService cameraFirmwareService,
        CameraTimeSyncService cameraTimeSyncService, CameraPropertyService cameraPropertyService,
        CameraHwTriggerService cameraHwTriggerService, TestManager testManager,
        GeometricCalibrationManager calibrationManager, ProcessRecipeManager processRecipeManager,
        ProgramArguments commandLineArguments, string titleMessage, RegistrationService registrationService,
        Action openRegisterWindow, P1Infrastructure.DataEventStorage.DataEventStorage dataEventStorage) : base("MainWindow", title,
        keyboardHandler)
    {
        _programOptions = programOptions;
        _keyboardHandler = keyboardHandler;
        _windowManager = windowManager;
        _terminate = terminate;
        _uiConfigurationEventGroup = uiConfigurationEventGroup;
        _projectEventGroup = projectEventGroup;
        _projectManager = projectManager;
        _processManager = processManager;
        _processRecipeManager = processRecipeManager;
        _previewGenerator = previewGenerator;
        _fileCopyManager = fileCopyManager;
        _cameraManager = cameraManager;
        _captureManager = captureManager;
        _cameraFirmwareService = cameraFirmwareService;
        _cameraTimeSyncService = cameraTimeSyncService;
        _cameraPropertyService = cameraPropertyService;
        _cameraHwTriggerService = cameraHwTriggerService;
        _testManager = testManager;
        _titleMessage = titleMessage;
        _registrationService = registrationService;
        _openRegisterWindow = openRegisterWindow;
        // Registration is optional. UpdateTitle also checks the service for null, so the title
        // still builds without it.
        if (_registrationService != null)
        {
            _registrationService.RegisterEvent += OnRegisterChanged;
        }

        _undoManager = new UndoManager();

        // The image manager receives the inverse of EnableAerial as its last argument and is
        // shared by the thumbnail, image, info-bar and process-controller objects created below.
        _imageFileManager = new ImageFileManager(_projectManager, previewGenerator, _undoManager,
            uiConfigurationEventGroup, !_programOptions.EnableAerial);
        _uiDispatcher = Dispatcher.CurrentDispatcher;

        // Setup UI update event handlers
        _dataEventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Input);

        // IsFilesImported is subscribed with its own id, but HandleDataEvent has no case for it,
        // so such events fall through the switch.
        _projectEventGroup.IsFilesImported.Subscribe(_dataEventDispatcher, (int)EventId.kIsFilesImported);
        _projectEventGroup.SelectedThumbnailImageId.Subscribe(_dataEventDispatcher, (int)EventId.kSelectedThumbnailImageId);
        _uiConfigurationEventGroup.ProcessRecipeListChanged.Subscribe(_dataEventDispatcher, (int)EventId.kProcessRecipesChanged);
        _uiConfigurationEventGroup.SelectedProcessRecipe.Subscribe(_dataEventDispatcher, (int)EventId.kProcessRecipesChanged);
        _uiConfigurationEventGroup.ImportRecipes.Subscribe(_dataEventDispatcher, (int)EventId.kImportRecipeChanged);
        _uiConfigurationEventGroup.SelectedImportRecipe.Subscribe(_dataEventDispatcher, (int)EventId.kImportRecipeChanged);
        _uiConfigurationEventGroup.ResourceMonitorVisibility.Subscribe(_dataEventDispatcher, (int)EventId.kShowResourceMonitor);
        _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Subscribe(_dataEventDispatcher, (int)EventId.kAutomaticallyCreatePreviews);
        _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Subscribe(_dataEventDispatcher, (int)EventId.kSaveCreatedPreviewsAsJpegs);
        _uiConfigurationEventGroup.AutoProcessOnDrop.Subscribe(_dataEventDispatcher, (int)EventId.kAutoProcessOnDrop);
        _uiConfigurationEventGroup.UseDistributedProcessing.Subscribe(_dataEventDispatcher, (int)EventId.kUseDistributedProcessing);
        _uiConfigurationEventGroup.ProcessType.Subscribe(_dataEventDispatcher, (int)EventId.kProcessType);

        // The current setting is applied once here. Later changes arrive through
        // kUseDistributedProcessing in HandleDataEvent.
        processManager.EnableDistributedProcessing = uiConfigurationEventGroup.UseDistributedProcessing.Data;
        // Processing state changes lock or unlock the UI through OnProcessingProjectInProgress and
        // set the previews flag through OnProcessPreviewsInProgress.
        processManager.ProcessProjectEvent += OnProcessingProjectInProgress;
        processManager.ProcessPreviewsEvent += OnProcessPreviewsInProgress;

        _distributedProcessManager = processManager.DistributedProcessManager;

        // This handler updates the image count, the empty-project fallback and the monitored
        // drives. A second subscription further down only refreshes IsSelectImageViewEnabled.
        _imageFileManager.ImagesChangedEvent += OnImageFileImagesChangedEvent;
        // Card monitoring runs only when both services exist. Otherwise _cardMonitor stays null
        // and the external-drive list stays empty.
        if (cardMonitor != null && logicalDriveHelper != null)
        {
            _cardMonitor = cardMonitor;
            _logicalDriveHelper = logicalDriveHelper;
            // Insert and remove notifications are marshalled to the UI thread because
            // UpdateExternalDrives rebuilds a bound collection. An inserted card is imported into
            // the project with the selected import recipe (after asking, unless the recipe imports
            // inserted cards on its own).
            _cardMonitor.DeviceInserted += (sender, args) => Execute.OnUIThread(() =>
            {
                UpdateExternalDrives();
                // A directory separator is appended to the card's root directory before importing.
                // The second argument is passed as true.
                _logicalDriveHelper.HandleImportFromDirectory(args.RootDirectory + Path.DirectorySeparatorChar, true);
            });
            _cardMonitor.DeviceRemoved += (sender, args) => Execute.OnUIThread(() =>
            {
                UpdateExternalDrives();
                _logicalDriveHelper.HandleMemoryCardRemoved(args.RootDirectory);
            });
            // Started only after both handlers are attached, so no insert or remove notification
            // is missed.
            _cardMonitor.Start();
        }

        // Gives the shared ProgressBar factory a method of this class, so progress bars created
        // elsewhere appear in ProgressBarList.
        ProgressBar.Initialize(AddProgressBar);

        Menu fileMenu = new Menu("File", this, _keyboardHandler);
        // Both process commands need EnableProcessing, and the Core edition gets only "Process All
        // Images".
        if (programOptions.EnableProcessing)
        {
            fileMenu.AddActionMenu("Process All Images", Process, Key.P, ModifierKeys.Control);
            if (_programOptions.Edition != ProgramOptions.ProgramEdition.Core)
            {
                fileMenu.AddActionMenu("Process Selected Images", ProcessSelected);
            }
        }

        if (programOptions.EnableDashboard)
        {
            _performanceDashboardWindow = new PerformanceDashboardWindowViewModel(_keyboardHandler);
        }

        if (programOptions.EnableAddImages)
        {
            fileMenu.AddActionMenu("Add Images", AddFromFileSystem);
        }
        if(programOptions.EnableCopying)
        {
            fileMenu.AddActionMenu("Copy Images", ImportFromFileSystem, toolTip: "Copy files or folders using current copy recipe");
        }
        // The settings icon is optional. Without the resource the Settings item is created with a
        // null icon.
        DrawingImage settingsIcon = null;
        if (Application.Current.Resources.Contains("SettingsIcon"))
        {
            settingsIcon = Application.Current.Resources["SettingsIcon"] as DrawingImage;
        }

        // A lambda is used because _thumbnailViewModel is assigned later in this constructor. The
        // field is read when the item is clicked.
        fileMenu.AddActionMenu("Remove All Images", () => { _thumbnailViewModel.ClearProjectAsk(); });

        fileMenu.AddMenuSeparator();

        if (programOptions.EnableAddImages)
        {
            fileMenu.AddActionMenu("Select All", _imageFileManager.SelectAll, Key.A, ModifierKeys.Control);
            fileMenu.AddActionMenu("Deselect All", _imageFileManager.ClearSelectedImages, Key.D, ModifierKeys.Control);

            fileMenu.AddMenuSeparator();

            // Quality values are 1 for good, -1 for bad and 0 for clear. G, B and Space are
            // plain-key shortcuts, while Ctrl+B is reserved for "Remove Bad Images".
            fileMenu.AddActionMenu("Mark Good", () => _imageFileManager.SetQuality(1), Key.G);
            fileMenu.AddActionMenu("Mark Bad", () => _imageFileManager.SetQuality(-1), Key.B);
            fileMenu.AddActionMenu("Mark Clear", () => _imageFileManager.SetQuality(0), Key.Space);

            fileMenu.AddMenuSeparator();

            fileMenu.AddActionMenu("Remove Bad Images", _imageFileManager.RemoveBadImages, Key.B, ModifierKeys.Control);
            fileMenu.AddActionMenu("Remove Selected Images", _imageFileManager.RemoveSelectedImages, Key.Delete);
            fileMenu.AddActionMenu("Undo Remove Selected Images", _imageFileManager.UndoRemoveImages);
            fileMenu.AddActionMenu("Redo Remove Selected Images", _imageFileManager.RedoRemoveImages);
        }

        fileMenu.AddMenuSeparator();

        // Like Remove All, Settings reads _settingsViewModel at click time because that page is
        // built further down.
        fileMenu.AddActionMenu("Settings", () => { GoToViewModel(_settingsViewModel); }, Key.S, ModifierKeys.None, "", settingsIcon);

        fileMenu.AddMenuSeparator();

        fileMenu.AddActionMenu("Exit", OnClose);

        Menu helpMenu = new Menu("Help", this, _keyboardHandler);
        helpMenu.AddActionMenu("Keyboard Shortcuts", ShowHelp, Key.H);
        helpMenu.AddActionMenu("Open Messages Window", ShowStatusBar, Key.M);
        // The resource monitor option takes Ctrl+M, while plain M opens the messages window.
        helpMenu.AddOptionMenu("Show Resource Monitor", "ShowResourceMonitor", Key.M, ModifierKeys.Control);
        if (_performanceDashboardWindow != null)
        {
            helpMenu.AddActionMenu("Open Dashboard", ShowPerformanceDashboard, Key.D);
        }

        helpMenu.AddMenuSeparator();
        helpMenu.AddActionMenu("About...", () => { GoToViewModel(_aboutViewModel); }, Key.A);
        if (programOptions.EnableAerial)
        {
            // The same registration callback is used in both editions; only the menu caption
            // differs.
            helpMenu.AddActionMenu("License...", openRegisterWindow);
        }
        else
        {
            helpMenu.AddActionMenu("Registration...", openRegisterWindow);
        }

        helpMenu.AddActionMenu("Save Diagnostics Log...", Diagnostics, toolTip: "Collect data for support");

        // The Options menu exists only in test mode outside the aerial edition. It is added to the
        // bar near the end, just before Help.
        Menu optionsMenu = null;
        if (programOptions.IsTestMode && !programOptions.EnableAerial)
        {
            optionsMenu = new Menu("Options", this, _keyboardHandler);
            optionsMenu.AddOptionMenu("Use Distributed Processing", "UseDistributedProcessing");
            optionsMenu.AddOptionMenu("Auto-process Images on File-drop", "AutoProcessOnDrop");
            optionsMenu.AddOptionMenu("Automatically Create Previews", "AutomaticallyCreatePreviews",
                "If previews are not present in images, they can be generated from raw data");
            optionsMenu.AddOptionMenu("Save Created Previews as JPEGs", "SaveCreatedPreviewsAsJpegs",
                "Generated previews can be saved as JPEGS in a subfolder called 'Previews'");
            optionsMenu.AddMenuSeparator();
        }
        // The Test menu depends on the IsDebugMode configuration value as read at construction;
        // later changes to that value do not rebuild it.
        if (_uiConfigurationEventGroup.IsDebugMode.Data)
        {
            _testMenu = new Menu("Test", this, _keyboardHandler);
            if (programOptions.EnableAerial)
            {
                _testMenu.AddActionMenu("Set Window Size to 1920x1080", SetViewSize);
            }
            else
            {
                _testMenu.AddActionMenu("List External Drives", UpdateExternalDrives, Key.U);
                _testMenu.AddOptionMenu("Disable Image View", "DisableImageView");
                _testMenu.AddActionMenu("Distributed Processing", ProcessSelectedDistributed);
                _testMenu.AddOptionMenu("Enable ImageSDK logging", "EnableImageSdkLogging");
                _testMenu.AddActionMenu("Increment Nodes", IncrementNoOfParallelJobs);
                _testMenu.AddActionMenu("Decrement Nodes", DecrementNoOfParallelJobs);
                _testMenu.AddActionMenu("Create Sidecar Files", CreateSidecars, Key.Z);
                // Z creates sidecar files for the selection and Shift+Z processes from them, using
                // the two SideCar toggles below.
                _testMenu.AddActionMenu("Process From Sidecar Files", ProcessSidecars, Key.Z, ModifierKeys.Shift);
                _testMenu.AddOptionMenu("SideCar: stitch", "SideCarStitching");
                _testMenu.AddOptionMenu("SideCar: stack", "SideCarStacking");
            }
        }

        // The View menu is always built because the Back item lives in it. It is added to the menu
        // bar only in test mode outside the aerial edition.
        Menu viewMenu = null;
        viewMenu = new Menu("View", this, _keyboardHandler);
        _goBackMenu = viewMenu.AddActionMenu("Back", OnPreviousView, Key.Escape);
        viewMenu.AddMenuSeparator();
        viewMenu.AddActionMenu("Thumbnails", () => { GoToViewModel(_thumbnailViewModel); }, Key.T);
        // The Image item does nothing unless an image is currently selected. EditAdjustment can
        // still refuse when the image view is disabled or no recipe is selected.
        viewMenu.AddActionMenu("Image", () =>
        {
            if (_imageFileManager.CurrentSelectedImage != null)
            {
                EditAdjustment();
            }
        }, Key.I);
        if (_uiConfigurationEventGroup.IsDebugMode.Data)
        {
            viewMenu.AddActionMenu("Test View", () => { GoToViewModel(_testViewModel); });
            viewMenu.AddActionMenu("Prototype View", () => { GoToViewModel(_protoTypeViewModel); }, Key.P, ModifierKeys.Shift);
        }

        // Exactly one camera page entry is added, and only when a camera manager exists. Both
        // entries use C, matching OnSelectCameraView.
        if (_cameraManager != null)
        {
            if (programOptions.EnableAerial)
            {
                viewMenu.AddActionMenu("Aerial", () => { GoToViewModel(_aerialViewModel); }, Key.C);
            }
            else
            {
                viewMenu.AddActionMenu("Camera", () => { GoToViewModel(_cameraViewModel); }, Key.C);
            }
        }

        // The process control raises StartEvent for the selection and StartAllEvent for the whole
        // project. Auto-processing starts from the current AutoProcessOnDrop setting and is kept
        // in step by kAutoProcessOnDrop.
        _processControlViewModel = new ProcessControlViewModel();
        _processControlViewModel.StartEvent += ProcessSelected;
        _processControlViewModel.StartAllEvent += Process;
        _processControlViewModel.IsAutoProcessingEnabled = _uiConfigurationEventGroup.AutoProcessOnDrop.Data;
        _selectedBrush = Application.Current.FindResource("SelectionBrush") as Brush;
        _unselectedBrush = Application.Current.FindResource("ColorGrayBrush") as Brush;
        // FindResource throws when a key is missing, so the fallback colours apply only when the
        // resource exists but is not a Color.
        _greenBrush = new SolidColorBrush(Application.Current.FindResource("Green") as System.Windows.Media.Color? ?? System.Windows.Media.Color.FromRgb(0x00, 0xAE, 0x00));
        _redBrush = new SolidColorBrush(Application.Current.FindResource("Red") as System.Windows.Media.Color? ?? System.Windows.Media.Color.FromRgb(0xFF, 0x00, 0x00));
        _alarmBrush = _redBrush;

        // The thumbnail page gets callbacks into this class for processing, shortcuts, viewing,
        // focus and adding files; NotSupported is also passed to it.
        _thumbnailViewModel = new ThumbnailViewModel("Thumbnails", _projectManager, processManager, _processControlViewModel, previewGenerator,
            _imageFileManager, ProcessImages, AddLocalShortcut, RemoveLocalShortcut, SelectImageForViewing, uiConfigurationEventGroup,
            SetFocus, _programOptions, AddFromFileSystem, NotSupported);

        _imageViewModel = new ImageInfoViewModel("Image", AddLocalShortcut, RemoveLocalShortcut, _projectManager,
            processManager, previewGenerator, _imageFileManager, calibrationManager, OnSelectThumbnailView, GoToNextImage,
            GoToPreviousImage, SelectImageForViewing, uiConfigurationEventGroup, adjustmentsEventGroup, keyboardHandler, windowManager, processRecipeManager, programOptions);
        // Recipe edits made in the image page are written to disk through SaveRecipe.
        _imageViewModel.OnUpdateRecipe += SaveRecipe;

        if (_uiConfigurationEventGroup.IsDebugMode.Data)
        {
            _testViewModel = new TestViewModel("Test", AddLocalShortcut, RemoveLocalShortcut, _keyboardHandler, _windowManager);
            _protoTypeViewModel = new ProtoTypeViewModel("ProtoType", AddLocalShortcut, RemoveLocalShortcut);
        }

        _shortCutViewModel = new ShortCutViewModel();
        _helpViewModel = new HelpViewModel("Help", AddLocalShortcut, RemoveLocalShortcut, _shortCutViewModel);
        _thumbnailViewModel.ShortCutView = _shortCutViewModel;
        _aboutViewModel = new AboutViewModel("About", AddLocalShortcut, RemoveLocalShortcut, version, programOptions);
        // The hardware-sync dialog model is created on the first open and reused after that
        // through ??=. The whole callback is null when there is no camera manager.
        UiCamera.Dialogs.CameraHwSynchSetupViewModel hwSynchSetup = null;
        _settingsViewModel = new SettingsViewModel("Settings", this.AddLocalShortcut, this.RemoveLocalShortcut,
            _cameraManager == null ? null : () => OpenWindowWithModel(hwSynchSetup ??= new UiCamera.Dialogs.CameraHwSynchSetupViewModel(_keyboardHandler, _cameraManager, cameraEventGroup)),
            programOptions, uiConfigurationEventGroup, cameraEventGroup, keyboardHandler, dataEventStorage
            , _windowManager
        );

        if (_cameraManager != null)
        {
            if (programOptions.EnableAerial)

            {
                _aerialViewModel = new AerialViewModel("Aerial", _cameraManager, _captureManager, _cameraFirmwareService,
                    _cameraTimeSyncService, _cameraPropertyService, _cameraHwTriggerService, _keyboardHandler, _windowManager,
                    _projectManager, cameraEventGroup, cameraSettingsStorage, cameraSettingsStorageGroup,
                    SelectImageForViewing, AddLocalShortcut, RemoveLocalShortcut);


                // Only the aerial page drives the alarm indicator.
                _aerialViewModel.AlarmEvent += OnAlarm;
            }
            else
            {
                _cameraViewModel = new CameraViewModel("Camera", programOptions, _cameraManager, _captureManager, _cameraFirmwareService,
                    _cameraTimeSyncService, _cameraPropertyService, _keyboardHandler, _windowManager,
                    _projectManager, cameraEventGroup, SelectImageForViewing, AddLocalShortcut, RemoveLocalShortcut);
            }

            // The toolbar camera button is shown whenever a camera page exists.
            ShowSelectCameraViewButton = true;
        }

        if (fileCopyManager != null)
        {
            if (fileCopyManager != null)
            {
                // Copying locks the main menu and info bar through OnFileCopyManagerIsRunning,
                // even when the copy page is not created.
                fileCopyManager.IsRunningEvent += OnFileCopyManagerIsRunning;
            }
            if (programOptions.EnableCopying)
            {
                _copyViewModel = new CopyViewModel("Card", _projectManager, _uiConfigurationEventGroup,
                    AddLocalShortcut, RemoveLocalShortcut, fileCopyManager);
                // Closing the copy page returns to the previous page on the back stack.
                _copyViewModel.CloseEvent += OnPreviousView;
            }
        }

        // The image page's browse-tokens object is handed to the info bar as its preview update
        // block.
        var previewUpdateBlock = _imageViewModel.FileSettingsControls.OnBrowseTokens;

        InfoBar = new InfoBarViewModel(_windowManager, _keyboardHandler, programOptions, uiConfigurationEventGroup, processRecipeManager, _imageFileManager, previewUpdateBlock);

        InfoBar.GoBackEvent += OnPreviousView;
        InfoBar.GoToCameraEvent += OnGoToCameraView;
        InfoBar.PreviewControlViewModel = new PreviewControlViewModel(previewGenerator);

        InfoBar.ProcessControlViewModel = _processControlViewModel;

        InfoBar.ShowExternalDrives = _programOptions.EnableCardSupport;

        // The camera button stays hidden until OnCameraListChanged sees an available camera.
        InfoBar.ShowCamera = false;
        if (_cameraManager != null)
        {
            _cameraManager.CameraListChangedEvent += OnCameraListChanged;
        }

        if (programOptions.EnableProcessing)
        {
            InfoBar.ProcessControlViewModel.IsVisible = true;
        }

        StatusBarViewModel = new UiStatusBarViewModel(keyboardHandler, projectEventGroup);

        // The add order here is the left-to-right order of the menu bar. Page menus come from the
        // page view models themselves.
        _menuView.Add(fileMenu);
        if (programOptions.IsTestMode && !programOptions.EnableAerial)
        {
            _menuView.Add(viewMenu);
        }

        _menuView.Add(_thumbnailViewModel.Menu);
        _menuView.Add(_imageViewModel.Menu);

        if (_uiConfigurationEventGroup.IsDebugMode.Data)
        {
            _menuView.Add(_testViewModel.Menu);
            _menuView.Add(_protoTypeViewModel.Menu);
            _menuView.Add(_testMenu);
        }

        if (_cameraManager != null)
        {
            if (_aerialViewModel != null)
            {
                _menuView.Add(_aerialViewModel.Menu);
            }
            else
            {
                _menuView.Add(_cameraViewModel.Menu);
            }
        }

        if (_copyViewModel != null)
        {
            _menuView.Add(_copyViewModel.Menu);
        }

        if (optionsMenu != null)
        {
            _menuView.Add(optionsMenu);
        }

       _menuView.Add(helpMenu);

        // The back stack is empty at start, so Back starts disabled and the info bar shows a
        // disabled button.
        if (_goBackMenu != null)
        {
            _goBackMenu.IsEnabled = false;
            InfoBar.IsGoBackEnabled = _goBackMenu.IsEnabled;
            InfoBar.IsGoBackVisible = true;
        }
        else
        {
            InfoBar.IsGoBackVisible = false;
        }

        // Fills the info-bar drive list and the empty-project help text once all the objects they
        // read exist.
        UpdateExternalDrives();
        UpdateHelpText();

        _statusBarTimer = new DispatcherTimer();
        _statusBarTimer.Tick += OnClearStatusBar;

        StatusBar.OnStatusStart += OnStatusBarStart;
        StatusBar.OnStatusDone += OnStatusBarDone;

        // Send all existing message to status bar window
        List<StatusItem> messages = StatusBar.GetAllMessages();
        // Messages logged before this window existed are replayed with a 20-second display time.
        // Start times become relative to StatusBar.ReferenceTimeMs and are clamped at zero: for
        // example, 1500 with reference 1000 gives 500, and 800 gives 0.
        foreach (StatusItem item in messages)
        {
            long startMs = Math.Max(0, item.StartMs - StatusBar.ReferenceTimeMs);
            OnStatusBarStart(item.Id, startMs, true, item.Message, 20);
        }

        _imageFileManager.ImagesChangedEvent += (OnImagesChanged);

        // The process controller receives the image manager, process manager, process control and
        // the estimated-processing-time configuration value.
        _processController = new ProcessController(_imageFileManager, _processManager, _processControlViewModel, _uiConfigurationEventGroup.EstimatedProcessingTimeMs);

        // The process control receives keyboard input directly from the global keyboard handler.
        _keyboardHandler.AddClient(_processControlViewModel);
        BuildShortcutHelpText();

        // In test mode the test manager's command-line runs start once the program is up: a
        // simulated memory card (-memoryCardRootDirectory) and a source folder
        // (-sourceRootDirectory) imported with the selected recipe.
        if (programOptions.IsTestMode)
        {
            // BeginOnUIThread queues the work, so the test runs begin only after the constructor,
            // including the first Contents assignment below, has finished.
            Execute.BeginOnUIThread(async () =>
            {
                if (commandLineArguments.CheckCommandLineArgument("-memoryCardRootDirectory"))
                    await _testManager.SimulateInsertMemoryCard(commandLineArguments);
                await _testManager.AutomaticallyProcessImagesFromArguments(commandLineArguments);
            });
        }

        // The first page is the aerial page in the aerial edition and the thumbnail page
        // otherwise.
        if (_programOptions.EnableAerial)
        {
            Contents = _aerialViewModel;
        }
        else
        {
            Contents = _thumbnailViewModel;
        }
    }

    private void NotSupported()
    {
        PopupMessage.Show(MessageNumber.NoMessageNumber, "iX Trigger", "Not supported");
    }

    /// <summary>
    /// Briefly making the window topmost and activating it raises it above other windows. Resetting
    /// Topmost afterwards restores normal stacking.
    /// </summary>
    private void SetFocus()
    {
        if (Window != null)
        {
            Window.Topmost = true;
            Window.Activate(); 
            Application.Current.MainWindow?.Focus();
            Window.Topmost = false;
        }

    }

    /// <summary>
    /// Test-menu command; the new node limit is reported on the status bar.
    /// </summary>
    private void IncrementNoOfParallelJobs()
    {
        _distributedProcessManager.MaxNoOfParallelJobs++;

        StatusBar.Status($"Max Job Nodes: {_distributedProcessManager.MaxNoOfParallelJobs}");
    }

    private void DecrementNoOfParallelJobs()
    {
        // The limit never drops below one: 3 becomes 2, and 1 stays 1.
        _distributedProcessManager.MaxNoOfParallelJobs = Math.Max(1, _distributedProcessManager.MaxNoOfParallelJobs-1);

        StatusBar.Status($"Max Job Nodes: {_distributedProcessManager.MaxNoOfParallelJobs}");
    }

    /// <summary>
    /// IsSelectImageViewEnabled is computed from the image count, so it has to be re-announced on
    /// every image change.
    /// </summary>
    private void OnImagesChanged()
    {
        NotifyOfPropertyChange("IsSelectImageViewEnabled");
    }

    /// <summary>
    /// Level 0 hides the indicator but keeps the last brush, level 1 shows it steadily in green and
    /// level 2 flashes it in red. Any other value leaves all three properties unchanged.
    /// </summary>
    private void OnAlarm(int alarmLevel)
    {
        switch (alarmLevel)
        {
            case 0: // no alarm
                IsAlarmFlashing = false;
                IsAlarmVisible = false; 
                break;
            case 1: // aligned
                IsAlarmFlashing = false;
                IsAlarmVisible = true;
                AlarmBrush = _greenBrush;
                break;
            case 2: // not aligned
                IsAlarmFlashing = true;
                IsAlarmVisible = true;
                AlarmBrush = _redBrush;
                break;
        }
    }

    public void OnAlarmButton()
    {
        OnSelectCameraView();
    }

    /// <summary>
    /// Collects diagnostics into a folder the user picks. Because the method is async void, an
    /// escaping exception would go to the dispatcher rather than a caller, so everything is caught
    /// and logged as a warning.
    /// </summary>
    private async void Diagnostics()
    {
        try
        {
            // The busy cursor covers only the camera-log fetch. It is disposed in the finally
            // block so the cursor is restored before the folder dialog opens, even if the fetch
            // throws.
            var log = new BusyCursor();
            var optionalDiagnosticsFiles = new Dictionary<string, string>();
            optionalDiagnosticsFiles.Add("Recipe", ((IApplicationContext)Application.Current).RecipeFolder);
            try
            {
                if (_cameraManager != null)
                {
                    // The camera log folder is added to the export only when the fetch returns a
                    // positive count.
                    if (await _cameraManager.GetCameraLogsAsync(((IApplicationContext)Application.Current).CameraLogFolder, true) > 0)
                    {
                        optionalDiagnosticsFiles.Add("Camera Logs", ((IApplicationContext)Application.Current).CameraLogFolder);
                    }
                }
            }
            finally
            {
                log.Dispose();
            }

            using (var dlg = new Forms.FolderBrowserDialog())
            {
                var result = dlg.ShowDialog();
                // Cancelling the folder dialog exports nothing.
                if (result != Forms.DialogResult.OK)
                {
                    return;
                }

                var path = dlg.SelectedPath;
                DiagnosticLogsExport.ExportLogs(((IApplicationContext)Application.Current).DebugLogFolder, ((IApplicationContext)Application.Current).ConfigFolder, path, optionalDiagnosticsFiles);

            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning("Unable to create diagnostics log: " + ex.Message);
        }
    }

    /// <summary>
    /// The previews flag is set on the UI thread because it raises property-change notifications
    /// for bound UI.
    /// </summary>
    private void OnProcessPreviewsInProgress(bool processingInProgress)
    {
        Execute.OnUIThread(() => ProcessingPreviewsInProgress = processingInProgress);
    }

    /// <summary>
    /// Receives the subscribed data events by EventId. Several cases re-announce a
    /// configuration-backed property, because those property setters only write the configuration
    /// value and rely on this event to notify the UI.
    /// </summary>
    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
        switch((EventId)clientId)
        {
            case EventId.kSelectedThumbnailImageId:
                // Selecting a thumbnail opens the image page only when the image manager reports a
                // current selection.
                if (_imageFileManager.CurrentSelectedImage != null)
                {
                    EditAdjustment();
                }

                break;
            case EventId.kProcessRecipesChanged:
            {
                // A change to the recipe list or selection refreshes the help text, reapplies the
                // recipe's adjustments in the image page and recomputes which output drives are
                // watched for space.
                UpdateHelpText();
                UpdateAdjustmentsInImageView();
                UpdateHarddrivesToMonitor();
                break;
            }
            case EventId.kImportRecipeChanged:
            {
                UpdateHelpText();
                break;
            }

            case EventId.kShowResourceMonitor:
                {
                    NotifyOfPropertyChange(() => ShowResourceMonitor);
                    // The monitor is built on a worker thread when turned on, unless one already
                    // exists, and its UI-side teardown is posted through the dispatcher when
                    // turned off.
                    if (_uiConfigurationEventGroup.ResourceMonitorVisibility.Data)
                    {
                        if (ResourceMonitor == null)
                        {
                            // Defer ResourceMonitor initialization to background to avoid blocking UI
                            Task.Run(() => CreateResourceMonitor());
                        }
                    }
                    else if (ResourceMonitor != null)
                    {
                        DestroyResourceMonitor();
                    }
                    break;
                }
            case EventId.kAutomaticallyCreatePreviews:
                {
                    NotifyOfPropertyChange(nameof(AutomaticallyCreatePreviews));

                    UpdateHelpText();
                    break;
                }
            case EventId.kSaveCreatedPreviewsAsJpegs:
                {
                    NotifyOfPropertyChange(nameof(SaveCreatedPreviewsAsJpegs));

                    UpdateHelpText();
                    break;
                }
            case EventId.kAutoProcessOnDrop:
            {
                // The process control's auto-processing flag is copied from the configuration
                // value, so the setting also affects file-drop processing.
                _processControlViewModel.IsAutoProcessingEnabled = _uiConfigurationEventGroup.AutoProcessOnDrop.Data;
                NotifyOfPropertyChange(() => AutoProcessOnDrop);
                UpdateHelpText(); 
                break;
            }

            case EventId.kUseDistributedProcessing:
            {
                 _processManager.EnableDistributedProcessing = _uiConfigurationEventGroup.UseDistributedProcessing.Data;
                 NotifyOfPropertyChange(() => UseDistributedProcessing);
                 UpdateHelpText();
                 break;
            }

            case EventId.kProcessType:
            {
                try
                {
                    // CPU selects the CPU architecture and clears IsCudaUsed. A value outside the
                    // three listed types changes nothing.
                    switch (_uiConfigurationEventGroup.ProcessType.Data)
                    {
                        case UiConfigurationEventGroup.ImageSdkProcessType.CPU:
                            P1.ImageSdk.Sdk.SetArchitecture(Sdk.Architecture.kArchCpu);
                            _uiConfigurationEventGroup.IsCudaUsed.Data = false;
                            break;
                        case UiConfigurationEventGroup.ImageSdkProcessType.CUDA:
                        // Automatic is treated exactly like CUDA. If the SDK throws, IsCudaUsed keeps
                        // its previous value.
                        case UiConfigurationEventGroup.ImageSdkProcessType.Automatic:
                            P1.ImageSdk.Sdk.SetArchitecture(Sdk.Architecture.kArchCuda);
                            _uiConfigurationEventGroup.IsCudaUsed.Data = true;
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // A status-bar message appears only when CUDA was chosen explicitly; with
                    // Automatic the failure is just logged.
                    if (_uiConfigurationEventGroup.ProcessType.Data == UiConfigurationEventGroup.ImageSdkProcessType.CUDA)
                    {
                        StatusBar.Status(Strings.Lookup("Generic", "Unable to set ImageSDK to use Cuda - try to upgrade the NVIDIA driver"));
                    }

                    Logger.LogWarning($"Unable to use Cuda. Exception: {ex.Message}");
                }

                break;
            }

        }
    }

    public void OnSelectThumbnailView()
    {
        GoToViewModel(_thumbnailViewModel);
    }

    public void OnSelectImageView()
    {
        EditAdjustment();
    }

    /// <summary>
    /// EnableAerial decides the target. If that page was not created, a null page is passed to
    /// GoToViewModel.
    /// </summary>
    public void OnSelectCameraView()
    {
        if (_programOptions.EnableAerial)
        {
            GoToViewModel(_aerialViewModel);
        }
        else
        {
            GoToViewModel(_cameraViewModel);
        }
    }

    /// <summary>
    /// Test-menu helper that resizes the main view to a fixed size. It does nothing before the view
    /// has loaded.
    /// </summary>
    private void SetViewSize()
    {
        if (_mainView != null)
        {
            _mainView.Width = 1920;
            _mainView.Height = 1080;
        }
    }

    /// <summary>
    /// The main menu and info bar stay disabled for as long as the copy manager reports it is
    /// running.
    /// </summary>
    private void OnFileCopyManagerIsRunning(bool isRunning)
    {
        if (isRunning)
        {
            DisableMenus();
        }
        else
        {
            EnableMenus();
        }
    }

    /// <summary>
    /// Keeps the resource monitor warning about the drives that processed files will be written to.
    /// With output next to the sources, each distinct source drive root is watched. With a fixed
    /// destination, only its drive letter is watched.
    /// </summary>
    private void UpdateHarddrivesToMonitor()
    {
        ProcessRecipe processRecipe =_uiConfigurationEventGroup.GetSelectedProcessRecipe();

        if (processRecipe != null)
        {
            if (processRecipe.PlaceOutputFilesWithSourceFiles)
            {
                var drives = new List<string>();
                var driveLetters = new List<string>();

                foreach (var image in _imageFileManager.Images)
                {
                    // Path.GetPathRoot can return null or an empty string for paths without a
                    // root, so those images are skipped.
                    string sourceRootDrive = Path.GetPathRoot(image.ScpRawPath);
                    if (sourceRootDrive != null && sourceRootDrive.Length > 0)
                    {
                        if (drives.Contains(sourceRootDrive) == false)
                        {
                            drives.Add(sourceRootDrive);
                            // Only the first character of the root is kept, upper-cased: "d:\"
                            // becomes "D".
                            var driveLetter = sourceRootDrive?.Substring(0, 1).ToUpper();
                            driveLetters.Add(driveLetter);
                        }
                    }
                }

                // remove old drives
                foreach (var drive in _outputDriveList.ToList())
                {
                    if (driveLetters.Contains(drive) == false)
                    {
                        ResourceMonitor?.RemoveDriveFromWarningList(drive);
                        _outputDriveList.Remove(drive);
                    }
                }
                
                // add new drives that should be monitored
                foreach (var drive in driveLetters)
                {
                    if(_outputDriveList.Contains(drive) == false)
                    {
                        ResourceMonitor?.AddDriveToWarningList(drive);
                        _outputDriveList.Add(drive);
                    }
                }
            }
            else
            {
                // An empty destination leaves the watched drives unchanged.
                if (processRecipe.DestinationRootDirectory.Length > 0)
                {
                    // For a destination of "f:\out", "F" is watched. Every other letter in the
                    // list is removed from the monitor, and the list becomes just [F].
                    string drive = processRecipe.DestinationRootDirectory.Substring(0, 1).ToUpper();

                    bool needToAdd = true;
                    foreach (string outputDrive in _outputDriveList)
                    {
                        if (outputDrive != drive)
                        {
                            ResourceMonitor?.RemoveDriveFromWarningList(outputDrive);
                        }
                        else
                        {
                            // The letter is already watched, so it is not added to the monitor
                            // again, though the list is still rebuilt.
                            needToAdd = false;
                        }
                    }
                    _outputDriveList.Clear();
                    _outputDriveList.Add(drive);
                    if (needToAdd)
                    {
                        ResourceMonitor?.AddDriveToWarningList(drive);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Finds the image by exact string match on its raw path. When nothing matches, the null result
    /// is still passed to SelectOne, and the overload below then returns without changing the page.
    /// </summary>
    private void SelectImageForViewing(string path, bool forceOpenImageViewer)
    {
        var imageFile = _imageFileManager.Images.FirstOrDefault(i => i.ScpRawPath == path);
        _imageFileManager.SelectOne(imageFile);
        SelectImageForViewing(imageFile, forceOpenImageViewer);
    }

    private void SelectImageForViewing(ImageFile imageFile, bool forceOpenImageViewer)
    {
        if (imageFile == null)
        {
            return;
        }

        // Selecting an image opens the image page only if that page is already showing or the
        // caller forces it; otherwise only the selection changes.
        if ((_imageViewModel.IsVisible) || forceOpenImageViewer)
        {
            EditAdjustment();
        }
    }

    /// <summary>
    /// SelectNext and SelectPrevious do the moving; the image page is refreshed only when it is
    /// visible.
    /// </summary>
    private void GoToNextImage()
    {
        var imageFile = _imageFileManager.SelectNext();
        SelectImageForViewing(imageFile, false);
    }

    private void GoToPreviousImage()
    {
        var imageFile = _imageFileManager.SelectPrevious();
        SelectImageForViewing(imageFile, false);
    }

    /// <summary>
    /// ShowProgressBars is computed from the list count, so it is re-announced after every add and
    /// remove. The close event removes the bar and unhooks itself.
    /// </summary>
    private void AddProgressBar(ProgressBarViewModel progress)
    {
        ProgressBarList.Add(progress);
        progress.CloseEvent += RemoveProgressBar;
        NotifyOfPropertyChange(nameof(ShowProgressBars));
    }

    private void RemoveProgressBar(ProgressBarViewModel progress)
    {
        ProgressBarList.Remove(progress);
        progress.CloseEvent -= RemoveProgressBar;
        NotifyOfPropertyChange(nameof(ShowProgressBars));
    }


    /// <summary>
    /// Adds one chosen file to the current project through TryAddImage; cancelling the dialog adds
    /// nothing.
    /// </summary>
    private void TestImageImport()
    {
        using (var dialog = new Forms.OpenFileDialog())
        {
            var result = dialog.ShowDialog();
            if (result != Forms.DialogResult.OK)
            {
                return;
            }

            var path = dialog.FileName;
            _projectManager.CurrentProject.TryAddImage(path);
        }
    }

    
    /// <summary>
    /// Creates a bar with an optional cancel action and adds it to ProgressBarList. This overload
    /// does not attach the close handler the other one does.
    /// </summary>
    private IProgressBar AddProgressBar(string title, Action cancelAction = null)
    {
        ProgressBarViewModel progressBar = new ProgressBarViewModel(title, cancelAction);
        ProgressBarList.Add(progressBar);
        NotifyOfPropertyChange(nameof(ShowProgressBars));
        return progressBar;
    }

    private void OnRegisterChanged(bool isRegistered)
    {
        UpdateTitle();
    }

    /// <summary>
    /// Rebuilds the title text. It does nothing until OnViewLoaded has created TitleBar, which is
    /// why it also runs there. In the aerial edition registration is ignored.
    /// </summary>
    private void UpdateTitle()
    {
        if (TitleBar == null)
        {
            return;
        }

        StringBuilder title = new StringBuilder();

        if (_programOptions.EnableAerial)
        {
            title.Append("iX Trigger");
            if (!String.IsNullOrEmpty(_titleMessage))
            {
                title.Append(" " + _titleMessage);
            }
            TitleBar.IsProjectRed = false;
        }
        else
        {
            title.Append(_programOptions.EditionName);
            if (!String.IsNullOrEmpty(_titleMessage))
            {
                title.Append(" " + _titleMessage);
            }

            // Example: a registered copy with an email and an expiry appends " - Registered to
            // <email>. Expires on <date>", using the current culture's short date. Without
            // registration it appends " - Unregistered" and IsProjectRed is set.
            if (_registrationService?.IsRegistered == true)
            {
                if (string.IsNullOrEmpty(_registrationService.Email) == false)
                {
                    title.Append(" - Registered to " + _registrationService.Email);
                }
                else
                {
                    title.Append(" - Registered");
                }

                if (_registrationService.ExpiryDate.HasValue)
                {
                    title.Append($". Expires on {_registrationService.ExpiryDate:d}");
                }

                TitleBar.IsProjectRed = false;
            }
            else
            {
                title.Append(" - Unregistered");
                TitleBar.IsProjectRed = true;
            }
        }

        TitleBar.OpenProject = title.ToString();

    }

    /// <summary>
    /// Creates the title bar, which receives CheckBeforeTermination, then starts the resource
    /// monitor off the UI thread and moves the prepared menus into the view's main menu.
    /// </summary>
    protected override void OnViewLoaded(object view)
    {
        TitleBar = new TitleBarViewModel(this, CheckBeforeTermination, true);
        UpdateTitle();
        NotifyOfPropertyChange(nameof(TitleBar));

        // Initialize ResourceMonitor on background thread to exclude PerformanceCounter creation from cold-start window
        Task.Run(() => InitializeResourceMonitorDeferred());

        MainView mainView = view as MainView;
        if (mainView != null)
        {
            _mainView = mainView;
            _menu = mainView.MainMenu;

            foreach (Menu menu in _menuView)
            {
                if (menu.MenuItem != null)
                {
                    // A WPF element can have only one logical parent, so each item is detached
                    // from any earlier menu before being added to this view's menu.
                    if (menu.MenuItem.Parent is System.Windows.Controls.Menu parentMenu)
                    {
                        parentMenu.Items.Remove(menu.MenuItem);
                    }

                    _menu.Items.Add(menu.MenuItem);
                }
            }
        }

        base.OnViewLoaded(view);
    }

    protected override void OnViewAttached(object view, object context)
    {
        base.OnViewAttached(view, context);
    }

    /// <summary>
    /// Runs on a worker thread from OnViewLoaded and creates the monitor only when its visibility
    /// setting is on.
    /// </summary>
    private void InitializeResourceMonitorDeferred()
    {
        if (!_uiConfigurationEventGroup.ResourceMonitorVisibility.Data)
        {
            Logger.LogDebug("ResourceMonitor visibility is disabled — skipping initialization");
            return;
        }

        CreateResourceMonitor();
    }

    /// <summary>
    /// The monitor is constructed on the calling thread, which is a worker thread in both callers.
    /// It is then published to the UI thread with BeginInvoke. After publishing, the "C" drive is
    /// added to its warning list whether or not it started.
    /// </summary>
    private void CreateResourceMonitor()
    {
        try
        {
            Logger.LogDebug("Creating ResourceMonitorViewModel on background thread");
            var resourceMonitor = new ResourceMonitorViewModel(_uiConfigurationEventGroup.ResourceMonitorVisibility,
                _uiConfigurationEventGroup.IsDebugMode.Data);
            // BeginInvoke: fire-and-forget so the background thread is not blocked waiting for the UI thread.
            _uiDispatcher.BeginInvoke(() =>
            {
                ResourceMonitor = resourceMonitor;
                if (resourceMonitor.FailedToStart)
                {
                    Logger.LogWarning("ResourceMonitor failed to start");
                    StatusBar.Status(Strings.Lookup("Generic",
                        "Unable to start resource monitor. Windows performance counters are most likely corrupted or misconfigured"));
                }
                ResourceMonitor?.AddDriveToWarningList("C");
                NotifyOfPropertyChange(nameof(ResourceMonitor));
            });
        }
        catch (Exception e)
        {
            Logger.LogWarning($"Failed to initialize ResourceMonitor: {e.Message}");
        }
    }

    /// <summary>
    /// Stopping and clearing happen together on the UI thread, so bindings see a single change to
    /// null.
    /// </summary>
    private void DestroyResourceMonitor()
    {
        _uiDispatcher.BeginInvoke(() =>
        {
            ResourceMonitor?.StopMonitoring();
            ResourceMonitor = null;
            NotifyOfPropertyChange(nameof(ResourceMonitor));
        });
    }

    /// <summary>
    /// Refuses to end the program while copying or project processing is running, showing a popup
    /// instead. Preview generation does not block shutdown. Otherwise it stops card monitoring and
    /// calls the terminate callback.
    /// </summary>
    private void CheckBeforeTermination()
    {
        string message = null;
        if (_fileCopyManager?.IsRunning == true)
        {
            message = Strings.Lookup("Message.Message", "Coping is currently running.\nPlease stop it before closing the program.");
        }
        else if (ProcessingProjectInProgress)
        {
            message = Strings.Lookup("Message.Message", "Processing of project is currently running.\nPlease stop it before closing the program.");
        }

        if (message != null)
        {
            string title = Strings.Lookup("Message.Title", "Processing in Progress");
            PopupMessage.Show(MessageNumber.NoMessageNumber, title, message);
            return;
        }

        _cardMonitor?.Stop();
        _terminate();
    }

    /// <summary>
    /// Rebuilds the info bar's external-drive list from the card monitor. Old card view models are
    /// unhooked before clearing so they no longer call OpenCopyWindow. It does nothing without a
    /// card monitor or before InfoBar exists.
    /// </summary>
    private void UpdateExternalDrives()
    {
        if (_cardMonitor == null)
        {
            return;
        }

        List<DriveInformation> driveList = _cardMonitor.GetExternalDrives();

        if (InfoBar != null)
        {
            foreach (ExternalCardViewModel card in InfoBar.ExternalDrives)
            {
                card.OpenCardEvent -= OpenCopyWindow;
            }

            InfoBar.ExternalDrives.Clear();

            foreach (DriveInformation driveInfo in driveList)
            {
                ExternalCardViewModel viewModel = new ExternalCardViewModel(driveInfo, "External drive");
                viewModel.OpenCardEvent += OpenCopyWindow;

                InfoBar.ExternalDrives.Add(viewModel);
            }
        }
    }

    /// <summary>
    /// Card clicks and the "Copy Images" command both end here. When the copy page was not created
    /// the path is ignored.
    /// </summary>
    private void OpenCopyWindow(string path)
    {
        if (_copyViewModel != null)
        {
            _copyViewModel.Path = path;
            GoToViewModel(_copyViewModel);
        }
    }

    /// <summary>
    /// Queues the message for the status-bar window under a lock on the shared queue, then signals
    /// it. The timer interval is set to the given seconds, and the localized text is posted to
    /// StatusText, which starts the timer.
    /// </summary>
    private void OnStatusBarStart(int id, long startMs, bool isComplete, string message, int seconds)
    {
        lock (_projectEventGroup.StatusBarQueue)
        {
            _projectEventGroup.StatusBarQueue
                .Enqueue(new StatusMessage(id, startMs, message, isComplete, 0));
        }

        _projectEventGroup.StatusBarQueueUpdated.Signal();

        _statusBarTimer.Interval = TimeSpan.FromSeconds(seconds);

        _uiDispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() =>
        {
            StatusText = Strings.Lookup("StatusBar", message);
        }));
    }

    /// <summary>
    /// Records completion at start plus duration, for example 2000 + 350 = 2350 ms. Unlike the
    /// start handler, it shows the message without localization and leaves the timer interval
    /// unchanged.
    /// </summary>
    private void OnStatusBarDone(int id, long startMs, string message, long durationMs)
    {
        StatusMessage statusMessage = new StatusMessage(id, startMs + durationMs, message, true, durationMs);
        lock (_projectEventGroup.StatusBarQueue)
        {
            _projectEventGroup.StatusBarQueue.Enqueue(statusMessage);
        }

        _projectEventGroup.StatusBarQueueUpdated.Signal();

        _uiDispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() =>
        {
            StatusText = message;
        }));
    }

    public void OnClose()
    {
        CheckBeforeTermination();
    }

    /// <summary>
    /// The window's close box ends the program as File > Exit does (which may refuse); the window
    /// itself closes when the program ends.
    /// </summary>
    public override Task<bool> CanCloseAsync(CancellationToken cancellationToken = default)
    {
        // Once termination is under way, the close is allowed without another check.
        if (Termination.IsTerminating)
            return Task.FromResult(true);
        Execute.BeginOnUIThread(CheckBeforeTermination);
        return Task.FromResult(false);
    }

    /// <summary>
    /// With an empty stack nothing happens. Otherwise the previous page returns, and Back stays
    /// enabled only if more history remains.
    /// </summary>
    private void OnPreviousView()
    {
        if (_viewModelStack.Count > 0)
        {
            Contents = _viewModelStack.Pop();

            if (_goBackMenu != null)
            {
                _goBackMenu.IsEnabled = _viewModelStack.Count > 0;
                InfoBar.IsGoBackEnabled = _goBackMenu.IsEnabled;
            }
        }
    }

    /// <summary>
    /// Prefers the regular camera page and falls back to the aerial page. With neither page nothing
    /// happens.
    /// </summary>
    private void OnGoToCameraView()
    {
        if (_cameraViewModel != null)
        {
            GoToViewModel(_cameraViewModel);
        }
        else if (_aerialViewModel != null)
        {
            GoToViewModel(_aerialViewModel);
        }
    }

    /// <summary>
    /// The camera button shows as soon as any proxy is available; an empty list or no available
    /// camera hides it.
    /// </summary>
    private void OnCameraListChanged(ConcurrentDictionary<string, CameraProxy> cameraList)
    {
        foreach (var entry in cameraList)
        {
            var proxy = entry.Value;
            if (proxy.Available)
            {
                InfoBar.ShowCamera = true;
                return;
            }
        }
        InfoBar.ShowCamera = false;
    }

    /// <summary>
    /// Posted to the UI thread with a 10 ms delay before the count is read. With zero images the
    /// count text is cleared, and an open image page falls back to thumbnails with the back stack
    /// emptied so Back cannot return to it. Otherwise it shows for example "1 Image" or "5 Images".
    /// </summary>
    private void OnImageFileImagesChangedEvent()
    {
        Execute.BeginOnUIThread(async () =>
        {
            // Wait a bit that image is actually loaded 
            await Task.Delay(10);

            int noOfImages = _imageFileManager.Images.Count;

            if (noOfImages == 0)
            {
                InfoBar.NoOfImagesText = "";
                if (Contents == _imageViewModel)
                {
                    GoToViewModel(_thumbnailViewModel);
                    ClearGoBackStack();
                }
            }
            else
            {
                string word = Strings.Lookup("Generic", "Images");
                if (noOfImages == 1)
                {
                    word = Strings.Lookup("Generic", "Image");
                }
                InfoBar.NoOfImagesText = $"{noOfImages} {word}";
            }

            UpdateHarddrivesToMonitor();
        });
    }

    /// <summary>
    /// Runs synchronously on the UI thread. While a project processes, the main menu, keyboard
    /// handler, shortcut keys and image view are disabled. The flag is set first, so the Contents
    /// guard already applies when the page switches.
    /// </summary>
    private void OnProcessingProjectInProgress(bool processingInProgress)
    {
        Execute.OnUIThread(() =>
        {
            ProcessingProjectInProgress = processingInProgress;
            MainMenu.IsEnabled = !processingInProgress;
            _keyboardHandler.IsEnabled = !processingInProgress;
            IsShortcutKeysEnabled = !processingInProgress;
            DisableImageView = processingInProgress;
            if (processingInProgress)
            {
                // The image page may stay open during processing, but any other page is replaced
                // by thumbnails.
                if (Contents != _thumbnailViewModel && Contents != _imageViewModel)
                {
                    GoToViewModel(_thumbnailViewModel);
                }
            }
        });
    }

    /// <summary>
    /// Choosing the current page again pushes nothing and only refreshes the Back state. A new page
    /// pushes the outgoing one when its PutOnViewStack allows it.
    /// </summary>
    private void GoToViewModel(MainWindowContents viewModel)
    {
        if (viewModel != Contents)
        {
            if (Contents != null && Contents.PutOnViewStack)
            {
                _viewModelStack.Push(Contents);
            }
            Contents = viewModel;
        }

        if (_goBackMenu != null)
        {
            _goBackMenu.IsEnabled = _viewModelStack.Count > 0;
            InfoBar.IsGoBackEnabled = _goBackMenu.IsEnabled;
        }
    }

    private void ClearGoBackStack()
    {
        _viewModelStack.Clear();
        if (_goBackMenu != null)
        {
            _goBackMenu.IsEnabled = false;
        }

        InfoBar.IsGoBackEnabled = false;
    }

    /// <summary>
    /// Builds the text the thumbnail page shows while the project is empty, from the preview
    /// options, the selected import recipe's auto-import target, auto-process-on-drop and the
    /// selected process recipe's output location and file type.
    /// </summary>
    private void UpdateHelpText()
    {
        StringBuilder helpText = new StringBuilder();
        helpText.AppendLine("Drop image files here...");
        helpText.AppendLine();
        helpText.AppendLine();
        helpText.AppendLine("Settings:");
        if (AutomaticallyCreatePreviews)
        {
            helpText.AppendLine("- Automatically create missing previews");
            // The JPEG line appears only together with the automatic-preview line.
            if (SaveCreatedPreviewsAsJpegs)
            {
                helpText.AppendLine("- Save created previews as JPEGs");
            }
        }

        helpText.AppendLine("");

        // The import recipe is matched by name against the selected import recipe; if none
        // matches, no import line is written.
        ImportRecipe importRecipe = _uiConfigurationEventGroup.ImportRecipes.Data.ToList()
            .FirstOrDefault(r => r.Name == _uiConfigurationEventGroup.SelectedImportRecipe.Data);
        if (importRecipe != null)
        {
            if (importRecipe.AutoImportOnMemoryCardInsert)
            {
                helpText.AppendLine($"-Automatically Import to: \"{importRecipe.DestinationRootDirectory}\"");
                helpText.AppendLine("");
            }
        }

        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();

        if (AutoProcessOnDrop)
        {
            helpText.AppendLine("- Automatically process images when dropped");
        }

        if (processRecipe != null)
        {
            if (processRecipe.PlaceOutputFilesWithSourceFiles)
            {
                helpText.AppendLine($"- Process to: folder next to IIQ files");
            }
            else
            {
                // A fixed destination is shown with the recipe's token example appended as a
                // subfolder after a backslash.
                helpText.AppendLine($"- Process to: \"{processRecipe.DestinationRootDirectory}\\{processRecipe.FolderNameService.TokenExample}\"");
            }
            helpText.AppendLine($"- File type: {processRecipe.OutputFileType.ToString().ToUpper()}");
        }

        _thumbnailViewModel.NoImages = helpText.ToString();
    }

    /// <summary>
    /// Creates sidecar files for the selected images with the selected process recipe. An empty
    /// selection shows a popup and creates nothing.
    /// </summary>
    public async void CreateSidecars()
    {
        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        List<ImageData> images = new List<ImageData>();
        foreach (var image in _imageFileManager.SelectedImages)
        {
            images.Add(image.ImageData);
        }

        if (images.Count == 0)
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, "Process Selected Images", "No Images Selected");
            return;
        }

        await _processManager.CreateSideCarsAsync(_projectManager.CurrentProject, processRecipe, images);
    }

    /// <summary>
    /// Processes the selected images from their sidecar files, with stitching and stacking taken
    /// from the two Test-menu toggles.
    /// </summary>
    public async void ProcessSidecars()
    {
        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        List<ImageData> images = new List<ImageData>();
        foreach (var image in _imageFileManager.SelectedImages) 
        {
            images.Add(image.ImageData);
        }

        SideCarOptions options = new SideCarOptions();
        options.Stitch = _sideCarStitching;
        options.Stack = _sideCarStacking;

        await _processManager.ProcessFromSideCarsAsync(_projectManager.CurrentProject, processRecipe, options, images);
    }

    /// <summary>
    /// Passing null instead of an image list is what the "Process All Images" command and the
    /// process control's start-all event use.
    /// </summary>
    public async void Process()
    {
        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        await _processManager.ProcessAsync(_projectManager.CurrentProject, processRecipe, null);
    }

    /// <summary>
    /// Callback handed to the thumbnail page, which supplies its own image list.
    /// </summary>
    public async void ProcessImages(List<ImageData> images)
    {
        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        await _processManager.ProcessAsync(_projectManager.CurrentProject, processRecipe, images);
    }

    /// <summary>
    /// Collects the selected images' data. An empty selection shows a popup instead of starting
    /// processing.
    /// </summary>
    public async void ProcessSelected()
    {
        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        List<ImageData> images = new List<ImageData>();
        foreach (var image in _imageFileManager.SelectedImages)
        {
            images.Add(image.ImageData);
        }

        if (images.Count == 0)
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, "Process Selected Images", "No Images Selected");
            return;
        }

        await _processManager.ProcessAsync(_projectManager.CurrentProject, processRecipe, images);
    }

    /// <summary>
    /// Test-menu path that bypasses the process manager and sends the selection straight to the
    /// distributed manager, with a progress bar whose maximum is the image count, closed after the
    /// run.
    /// </summary>
    public async void ProcessSelectedDistributed()
    {
        ProcessRecipe processRecipe =_uiConfigurationEventGroup.GetSelectedProcessRecipe();
        List<ImageData> images = new List<ImageData>();
        foreach (var image in _imageFileManager.SelectedImages)
        {
            images.Add(image.ImageData);
        }

        if (images.Count == 0)
        {
            await PopupMessage.Show(MessageNumber.NoMessageNumber, "Process Selected Images", "No Images Selected");
            return;
        }

        ICancelableProgressBar progress = ProgressBar.Create("Distributed Processing");
        progress.SetMax(images.Count);
        
        await _distributedProcessManager.ProcessAsync(_projectManager.CurrentProject, processRecipe, images, progress);

        progress.Close();
    }
  
    /// <summary>
    /// A folder chosen here opens the copy page preset to that path.
    /// </summary>
    public void ImportFromFileSystem()
    {
        var dlg = new Forms.FolderBrowserDialog();
        var result = dlg.ShowDialog();

        if (result == Forms.DialogResult.OK)
        {
            OpenCopyWindow(dlg.SelectedPath);
        }
    }

    /// <summary>
    /// One dialog selects either files or a folder. Name and existence checks are off, and the file
    /// name starts as placeholder text, so accepting while inside a folder returns a path ending in
    /// that text.
    /// </summary>
    public async void AddFromFileSystem()
    {
        string dummyFileName = "Select Image Files or a Folder";

        var dlg = new OpenFileDialog
        {
            Multiselect = true,
            CheckFileExists = false,
            CheckPathExists = true,
            ValidateNames = false,
            FileName = dummyFileName,
            Filter = "IIQ files (*.IIQ)|*.IIQ"
        };

        var result = dlg.ShowDialog();
        
        if (result == true)
        {
            // Example: "D:\Shoot\Select Image Files or a Folder" is treated as the folder
            // "D:\Shoot". Any returned name containing the placeholder text takes this branch.
            if (dlg.FileName.Contains(dummyFileName))
            {
                // User selected a folder
                var folder = new[] { Path.GetDirectoryName(dlg.FileName) };
                await _thumbnailViewModel.AddFilesOrFolder(folder);
            }
            else
            {
                // user selected files
                await _thumbnailViewModel.AddFilesOrFolder(dlg.FileNames);
            }
        }
    }

    /// <summary>
    /// Returns a new ConvertConfig with fixed output scale, dehazing, clarity and sharpening
    /// values.
    /// </summary>
    public ConvertConfig CreateConvertConfig()
    {
        ConvertConfig newConvert = new ConvertConfig();
        newConvert.SetOutputScale(0.1);
        newConvert.SetAerialDehazing(0.8f, 2, 1.0f);
        newConvert.SetClarity(1, 0.5f);
        newConvert.SetSharpening(1.2f, 2.0f, 1.0f, 0.0f);

        return newConvert;
    }

  
    private void EditAdjustment()
    {
        // While the image view is disabled (during processing, or by the Test menu) no image opens.
        if (DisableImageView)
        {
            return;
        }

        Guid processRecipeId = _uiConfigurationEventGroup.SelectedProcessRecipe.Data;  
        EditAdjustment(processRecipeId);
    }

    /// <summary>
    /// Needs at least one image and a selected process recipe, and shows a popup when either is
    /// missing. The recipe's serialized adjustments are loaded into the image page before the image
    /// is set. Without a current selection, the first image is shown and selected.
    /// </summary>
    private void EditAdjustment(Guid processRecipeId)
    {
        if (_imageFileManager.Images.Count == 0)
        {
            PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "View Image"), Strings.Lookup("Message.Message", "Please add an image before viewing a single image"));
            return;
        }

        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        if (processRecipe == null)
        {
            PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Message.Title", "View Image"), Strings.Lookup("Message.Message", "Could not find process recipe"));
            return;
        }

        _imageViewModel.SetConvertConfig(processRecipe, processRecipe.ConvertConfigSerialized, true, false);

        if (_imageFileManager.CurrentSelectedImage != null)
        {
            _imageViewModel.Image = _imageFileManager.CurrentSelectedImage;
        }
        else
        {
            _imageViewModel.Image = _imageFileManager.Images.First();
            _imageFileManager.SelectOne(_imageViewModel.Image);
        }

        GoToViewModel(_imageViewModel);
    }

    /// <summary>
    /// Keeps the image page's adjustments in step with a changed process recipe; with no selected
    /// recipe nothing changes.
    /// </summary>
    private void UpdateAdjustmentsInImageView()
    {
        ProcessRecipe processRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        if (processRecipe != null)
        {
            _imageViewModel.SetConvertConfig(processRecipe, processRecipe.ConvertConfigSerialized, true, false);
        }
    }

    /// <summary>
    /// Called when the image page updates a recipe. Write failures are logged and not passed back
    /// to the image page.
    /// </summary>
    private void SaveRecipe(ProcessRecipe processRecipe)
    {
        try
        {
            _processRecipeManager.WriteRecipe(processRecipe, false);
        }
        catch (Exception e)
        {
            Logger.LogWarning($"Could not export process recipe. {e.Message}");
        }
    }

    /// <summary>
    /// Toggles the dashboard: when its window exists and is topmost it is closed, otherwise the
    /// metrics are set up and the window is opened or brought forward.
    /// </summary>
    private void ShowPerformanceDashboard()
    {
        if (_performanceDashboardWindow.Window != null && _performanceDashboardWindow.Window.Topmost)
        {
            _performanceDashboardWindow.TryCloseAsync();
        }
        else
        {
            InitializeDashboardMetrics();
            OpenWindowWithModel(_performanceDashboardWindow);
        }
    }

    /// <summary>
    /// Connects the dashboard to capture data. The capture manager comes first, then the regular
    /// camera's live metrics. Failing those, it attaches to the aerial camera list. Errors are
    /// logged instead of thrown.
    /// </summary>
    private void InitializeDashboardMetrics()
    {
        try
        {
            if (_performanceDashboardWindow == null)
            {
                return;
            }

            // Initialize CaptureManager events for global measurements (Align, Orient, Stack, Stitch, Redistort)
            if (_captureManager != null)
            {
                _performanceDashboardWindow.InitializeCaptureManager(_captureManager);
                Logger.LogInformation("PerformanceDashboard: Initialized CaptureManager events");
            }

            // Try normal camera first
            if (_cameraViewModel != null)
            {
                // Metrics from the open regular camera take priority; when found, the aerial setup
                // below is skipped.
                if (_cameraViewModel.OpenCameraViewModel?.ImageModel != null)
                {
                    var metrics = _cameraViewModel.OpenCameraViewModel.ImageModel.GetCaptureMetrics();
                    if (metrics != null)
                    {
                        _performanceDashboardWindow.SetCaptureMetrics(metrics, null);
                        Logger.LogInformation("PerformanceDashboard: Initialized with live capture metrics from regular camera");
                        return;
                    }
                }
            }

            if (_aerialViewModel != null)
            {
                var allCamerasVm = _aerialViewModel.AllCamerasViewModel;
                if (allCamerasVm != null)
                {
                    // The existing aerial cameras are added and later additions or removals are
                    // followed through the collection subscription.
                    SubscribeToDashboardCameraChanges(allCamerasVm);
                    RefreshDashboardCameras(allCamerasVm);

                    Logger.LogInformation("PerformanceDashboard: Subscribed to dynamic camera changes in Aerial mode");
                    return;
                }
            }
            
            Logger.LogWarning("PerformanceDashboard: Could not initialize dashboard");
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"Could not initialize performance dashboard metrics: {ex.Message}");
        }
    }

    /// <summary>
    /// Subscribe to camera collection changes for dynamic dashboard updates in Aerial mode
    /// </summary>
    private void SubscribeToDashboardCameraChanges(AerialAllCameraViewModel allCamerasVm)
    {
        if (allCamerasVm?.CameraViewModelList == null)
        {
            return;
        }

        // Subscribe to collection changes for camera add/remove
        allCamerasVm.CameraViewModelList.CollectionChanged += (sender, e) =>
        {
            // Only Add and Remove actions are handled; other collection changes such as a reset
            // leave the dashboard as it is.
            if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Add)
            {
                foreach (AerialCameraViewModel camera in e.NewItems)
                {
                    OnDashboardCameraAdded(camera);
                }
            }
            else if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Remove)
            {
                foreach (AerialCameraViewModel camera in e.OldItems)
                {
                    OnDashboardCameraRemoved(camera);
                }
            }
        };
    }

    /// <summary>
    /// Refresh all cameras currently in the performance dashboard
    /// </summary>
    private void RefreshDashboardCameras(AerialAllCameraViewModel allCamerasVm)
    {
        if (allCamerasVm?.CameraViewModelList == null)
        {
            return;
        }

        // Add all existing cameras to dashboard
        foreach (AerialCameraViewModel camera in allCamerasVm.CameraViewModelList)
        {
            OnDashboardCameraAdded(camera);
        }
    }

    /// <summary>
    /// Handle camera added to Aerial library - add with metrics to dashboard
    /// </summary>
    private void OnDashboardCameraAdded(AerialCameraViewModel aerialCamera)
    {
        // Cameras without an image model or capture metrics are not added to the dashboard.
        if (aerialCamera?.ImageModel == null)
        {
            return;
        }

        var metrics = aerialCamera.ImageModel.GetCaptureMetrics();
        if (metrics == null)
        {
            return;
        }

        // Cameras are keyed by name in the dashboard, with "Unknown Camera" when the name is null.
        // Connection updates and removal use the same name.
        string cameraName = aerialCamera.Name ?? "Unknown Camera";
        bool isConnected = aerialCamera.IsConnected;
        _performanceDashboardWindow?.AddCamera(cameraName, metrics, isConnected);

        var cameraProxy = aerialCamera.CameraProxy;
        if (cameraProxy != null)
        {
            // Subscribe to detailed per-frame events for this camera
            _performanceDashboardWindow?.SubscribeToCameraProxy(cameraProxy, cameraName);
        }

        // The handler keeps the name captured at add time, so connection updates go to the
        // dashboard entry created here.
        aerialCamera.CameraConnectedEvent += (proxy, isConnectedNow) =>
        {
            _performanceDashboardWindow?.UpdateCameraConnectionStatus(cameraName, isConnectedNow);
        };

        Logger.LogDebug($"Dashboard: Added camera '{cameraName}' (connected: {isConnected})");
    }

    /// <summary>
    /// Handle camera removed from Aerial library - remove from dashboard
    /// </summary>
    private void OnDashboardCameraRemoved(AerialCameraViewModel aerialCamera)
    {
        string cameraName = aerialCamera.Name ?? "Unknown Camera";
        _performanceDashboardWindow?.RemoveCamera(cameraName);
        
        Logger.LogDebug($"Dashboard: Removed camera '{cameraName}'");
    }

    /// <summary>
    /// The shortcut list is rebuilt just before the help page opens, so it reflects the menus and
    /// local keys at that moment.
    /// </summary>
    private void ShowHelp()
    {
        BuildShortcutHelpText();
        GoToViewModel(_helpViewModel);
    }

    /// <summary>
    /// Gathers each menu's dynamic key map, in menu-bar order, and passes it with the global
    /// handler and this window's local keys to the shortcut view.
    /// </summary>
    private void BuildShortcutHelpText()
    {
        var menuList =
            new List<Dictionary<string, List<KeyList>>>();

        foreach (Menu menu in _menuView)
        {
            menuList.Add(menu.DynamicMenuKeys);
        }

        _shortCutViewModel.GetShortcutList(_keyboardHandler, this.LocalKeyList, menuList);
    }
    public void OpenStatusBarWindow()
    {
        OpenWindowWithModel(StatusBarViewModel);
    }

    /// <summary>
    /// Toggles the messages window: an active window is asked to close, otherwise it is opened.
    /// </summary>
    public void ShowStatusBar()
    {
        if (StatusBarViewModel.IsActive)
        {
            StatusBarViewModel.TryCloseAsync();
        }
        else
        {
            OpenStatusBarWindow();
        }
    }

    /// <summary>
    /// Backed by configuration. The setter only writes the value; the change notification and
    /// help-text refresh come back through kAutomaticallyCreatePreviews.
    /// </summary>
    public bool AutomaticallyCreatePreviews
    {
        get { return _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Data; }
        set
        {
            _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Data = value;
        }
    }

    /// <summary>
    /// Like AutomaticallyCreatePreviews, it is notified through its own data event,
    /// kSaveCreatedPreviewsAsJpegs.
    /// </summary>
    public bool SaveCreatedPreviewsAsJpegs
    {
        get { return _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Data; }
        set { _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Data = value; }
    }

    /// <summary>
    /// Shows the window for an inactive view model. An active one has its window activated and
    /// restored if minimized. A null model does nothing.
    /// </summary>
    private void OpenWindowWithModel(UiWindow viewModel)
    {
        if (viewModel == null)
        {
            return;
        }

        Window window = null;

        if (!viewModel.IsActive)
        {
            _windowManager.ShowWindowAsync(viewModel);
        }
        else
        {
            // Bring existing window to front if minimized
            window = viewModel.GetView() as Window;
            if (window != null)
            {
                window.Activate();
                if (window.WindowState == WindowState.Minimized)
                {
                    window.WindowState = WindowState.Normal;
                }
            }
        }

    }

    private void OnClearStatusBar(object sender, EventArgs e)
    {
        StatusText = "";
    }

    private void DisableMenus()
    {
        MainMenu.IsEnabled = false;
        InfoBar.IsEnabled = false;
    }

    private void EnableMenus()
    {
        MainMenu.IsEnabled = true;
        InfoBar.IsEnabled = true;
    }

    /// <summary>
    /// Walks the menu tree recursively and logs each item's header after its children.
    /// </summary>
    private void DumpMenu(ItemCollection menuItems)
    {
        foreach (object item in menuItems)
        {
            if (item is MenuItem menuItem)
            {
                DumpMenu(menuItem.Items);
                Logger.LogDebug($"Menu Item {menuItem.Header}");
            }
        }
    }

    public TitleBarViewModel TitleBar { get; private set; }
    public ResourceMonitorViewModel ResourceMonitor { get; set; }

    /// <summary>
    /// The setter's write comes back as kShowResourceMonitor, which notifies the UI and creates or
    /// destroys the monitor.
    /// </summary>
    public bool ShowResourceMonitor
    {
        get { return _uiConfigurationEventGroup.ResourceMonitorVisibility.Data; }
        set
        {
            _uiConfigurationEventGroup.ResourceMonitorVisibility.Data = value;
        }
    }

    public InfoBarViewModel InfoBar { get; private set; }

    /// <summary>
    /// The options menu names this property by the string "AutoProcessOnDrop", so a rename must
    /// change that string too; the same holds for the other option-menu properties.
    /// </summary>
    public bool AutoProcessOnDrop
    {
        get { return _uiConfigurationEventGroup.AutoProcessOnDrop.Data; }
        set
        {
            _uiConfigurationEventGroup.AutoProcessOnDrop.Data = value;
        }
    }

    /// <summary>
    /// The setter writes configuration; kUseDistributedProcessing then forwards the value to the
    /// process manager.
    /// </summary>
    public bool UseDistributedProcessing
    {
        get { return _uiConfigurationEventGroup.UseDistributedProcessing.Data; }
        set
        {
            _uiConfigurationEventGroup.UseDistributedProcessing.Data = value;
        }
    }

    /// <summary>
    /// Null until OnViewLoaded takes the view's menu. Disabling or enabling menus uses this
    /// reference.
    /// </summary>
    public System.Windows.Controls.Menu MainMenu
    {
        get { return _menu; }
        set { _menu = value; }
    }
    public bool DisableImageView
    {
        get { return _disableImageView; }
        set
        {
            Set(ref _disableImageView, value);
        }
    }

    /// <summary>
    /// Not backed by a data event, so the setter raises its own notification after forwarding the
    /// value to the distributed manager.
    /// </summary>
    public bool EnableImageSdkLogging
    {
        get { return _distributedProcessManager.EnableImageSdkLogging; }
        set
        {
            _distributedProcessManager.EnableImageSdkLogging = value;
            NotifyOfPropertyChange(()=>EnableImageSdkLogging);
        }
    }

    public bool SideCarStitching
    {
        get { return _sideCarStitching; }
        set { Set(ref _sideCarStitching, value); }
    }

    public bool SideCarStacking
    {
        get { return _sideCarStacking; }
        set { Set(ref _sideCarStacking, value); }

    }

    /// <summary>
    /// Computed from the list, so code that changes ProgressBarList must also notify this property.
    /// </summary>
    public bool ShowProgressBars => ProgressBarList.Count > 0;

    public BindableCollection<ProgressBarViewModel> ProgressBarList { get; } = new();

    /// <summary>
    /// The one place pages change. It hides the old page and, while a project processes, refuses
    /// any page other than thumbnails with a log entry. Otherwise it activates and shows the new
    /// page, copies its info-bar visibility and sets the info-bar controls.
    /// </summary>
    public MainWindowContents Contents
    {
        get { return _contents; }
        private set
        {
            if (_contents != null)
            {
                _contents.IsVisible = false;
            }

            if (ProcessingProjectInProgress && value != _thumbnailViewModel)
            {
                Logger.LogInformation("Tried to switch to other view while processing");
                return;
            }

            Set(ref _contents, value);

            if (_contents != null)
            {
                _contents.ActivateAsync();
                _contents.IsVisible = true;
                IsInfoBarVisible = _contents.IsInfoBarVisible;
            }

            // Sorting and thumbnail-size controls are shown only on the thumbnail page.
            if (_contents == _thumbnailViewModel)
            {
                AllowDrop = true;
                InfoBar.IsSortVisible = true;
                InfoBar.IsThumbnailSizeVisible = true;
            }
            else
            {
                AllowDrop = false;
                InfoBar.IsSortVisible = false;
                InfoBar.IsThumbnailSizeVisible = false;
            }

            // The final AllowDrop value is true for the thumbnail and image pages and false for
            // all others.
            AllowDrop = (_contents == _imageViewModel || _contents == _thumbnailViewModel);
            // The toolbar selection flags and brushes are computed from Contents, so all six are
            // re-announced after each change.
            NotifyOfPropertyChange("IsThumbnailViewSelected");
            NotifyOfPropertyChange("IsImageViewSelected");
            NotifyOfPropertyChange("IsCameraViewSelected");
            NotifyOfPropertyChange("ThumbnailViewBrush");
            NotifyOfPropertyChange("ImageViewBrush");
            NotifyOfPropertyChange("CameraViewBrush");
        }
    }

   
    public bool AllowDrop
    {
        get { return _allowDrop; }
        set
        {
            Set(ref _allowDrop, value);
        }
    }

    public bool ProcessingProjectInProgress
    {
        get { return _processingProjectInProgress; }
        set
        {
            // ProcessingInProgress depends on this flag, so it is announced too.
            Set(ref _processingProjectInProgress, value);
            NotifyOfPropertyChange(() => ProcessingInProgress);
        }
    }

    public bool ProcessingPreviewsInProgress
    {
        get { return _processingPreviewsInProgress; }
        set
        {
            Set(ref _processingPreviewsInProgress, value);
            NotifyOfPropertyChange(() => ProcessingInProgress);
        }
    }

    public bool ProcessingInProgress => ProcessingPreviewsInProgress  || ProcessingProjectInProgress;

    /// <summary>
    /// A non-empty value starts the clear timer and an empty one stops it. OnClearStatusBar
    /// therefore ends its own timer by setting an empty string.
    /// </summary>
    public string StatusText
    {
        get { return _statusText; }
        set
        {
            Set(ref _statusText, value);
            if (!String.IsNullOrEmpty(_statusText))
            {
                _statusBarTimer.Start();
            }
            else
            {
                _statusBarTimer.Stop();
            }
        }
    }

    public UiStatusBarViewModel StatusBarViewModel { get; private set; }

    // Toolbar properties
    public string StatusBarToolTip { get; set; } = Strings.Lookup("Generic", "Open Status Bar Window (M)");

    public string SelectThumbnailViewToolTip { get; set; } = Strings.Lookup("Generic", "Show Thumbnails (T)");

    public string SelectImageViewToolTip { get; set; } = Strings.Lookup("Generic", "Show Image (I)");

    public string SelectCameraViewToolTip { get; set; } = Strings.Lookup("Generic", "Show Cameras (C)");

    public bool IsSelectImageViewEnabled
    {
        get
        {
            return _imageFileManager.Images.Count > 0;
        }
    }

    public bool ShowSelectCameraViewButton { get; private set; }

    /// <summary>
    /// True for either camera page. When no camera page exists both fields are null, so a null
    /// Contents would also count as selected.
    /// </summary>
    public bool IsCameraViewSelected
    {
        get { return Contents == _cameraViewModel || Contents == _aerialViewModel; }
    }

    public bool IsThumbnailViewSelected
    {
        get { return Contents == _thumbnailViewModel; }
    }

    public bool IsImageViewSelected
    {
        get { return Contents == _imageViewModel; }
    }

    public bool IsInfoBarVisible
    {
        get { return _isInfoBarVisible; }
        set
        {
            Set(ref _isInfoBarVisible, value);
        }
    }

    public bool IsAlarmVisible
    {
        get { return _isAlarmVisible; }
        set
        {
            Set(ref _isAlarmVisible, value);
        }
    }

    public bool IsAlarmFlashing
    {
        get { return _isAlarmFlashing; }
        set
        {
            Set(ref _isAlarmFlashing, value);
        }
    }

    public Brush AlarmBrush
    {
        get { return _alarmBrush; }
        set
        {
            Set(ref _alarmBrush, value);
        }
    }
    public Brush CameraViewBrush
    {
        get
        {
            return IsCameraViewSelected ? _selectedBrush : _unselectedBrush;
        }
    }

    public Brush ThumbnailViewBrush
    {
        get
        {
            return IsThumbnailViewSelected ? _selectedBrush : _unselectedBrush;
        }
    }

    public Brush ImageViewBrush
    {
        get
        {
            return IsImageViewSelected ? _selectedBrush : _unselectedBrush;
        }
    }
}
