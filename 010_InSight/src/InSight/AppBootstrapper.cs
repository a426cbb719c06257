/*
 * Starts the program through Caliburn.Micro. The constructor calls Initialize, and the startup
 * handler then does all of the work in one pass, in dependency order: it parses the arguments,
 * starts the logger, resolves the edition, loads the skin, then creates the settings storages and
 * event groups. After that it creates the processing, camera, card, test and registration objects,
 * builds the main view model from all of them, and shows it. The fields keep the objects that
 * later callbacks still use, such as the registration window and the setting followers. Any
 * exception during startup is logged, shown to the user, and ends the program.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using Caliburn.Micro;
using InSight.Calibrations;
using InSight.Camera;
using InSight.Camera.Alarms;
using InSight.Camera.Services;
using InSight.CaptureManagement;
using InSight.CardDetect;
using InSight.CardDetect.Abstract;
using InSight.EventGroups;
using InSight.FileManagement;
using InSight.FileSystem;
using InSight.Preview;
using InSight.Process;
using InSight.Project;
using InSight.Resources.SkinManager;
using InSight.Test;
using InSight.UiAppRegistration;
using InSight.UiLicense;
using InSight.UiMain;
using InSight.UiMain.UiProgressBar;
using InSight.UiSplashScreen;
using P1AppRegistration;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataEventStorage;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.Utils;

namespace InSight
{
    /// <summary>
    /// The program's start: reads the command line (-edition, -test, -debug, -registrationServer
    /// and the test manager's own parameters), shows the splash screen, loads the skin, builds the
    /// settings, project, processing, camera and card objects, and opens the main window. An
    /// unregistered program (all editions but Aerial) opens the registration window first; closing
    /// it unregistered ends the program unless a registration was attempted.
    /// </summary>
    internal class AppBootstrapper : BootstrapperBase
    {
        /// <summary>The registration server when the command line names none (this machine).</summary>
        public const string DefaultRegistrationServer = "http://127.0.0.1:8790/";

        /// <summary>
        /// Group names used to file settings inside a storage. CameraSettingsGroup goes with the
        /// camera storage to both the camera manager and the main view model, so both of them
        /// address the same entries.
        /// </summary>
        private const string CameraSettingsGroup = "CameraSettings";
        private const string SettingsGroup = "Settings";
        private const string CameraGroup = "Camera";

        private readonly App _app;
        /// <summary>
        /// The single window manager. It is returned for IWindowManager and also given to the main
        /// view model, so every window is opened through this one instance.
        /// </summary>
        private readonly WindowManager _windowManager = new WindowManager();
        /// <summary>
        /// Shared by the main view model and by the registration and license windows.
        /// </summary>
        private readonly GlobalKeyboardManager _keyboardManager = new GlobalKeyboardManager();
        private SkinManager _skinManager;
        private RegistrationService _registrationService;
        private ProgramOptions _programOptions;
        private DataEventStorage _settingsStorage;
        private DataEventStorage _cameraSettingsStorage;
        private ImageLogService _imageLogService;
        private ImageFileCheckService _imageFileCheckService;

        public AppBootstrapper(App app)
        {
            _app = app;
            // Initialize hooks up the Caliburn startup. App creates this object only after every
            // folder exists, so the startup can rely on DebugLogFolder and ConfigFolder.
            Initialize();
        }

        /// <summary>
        /// The assemblies Caliburn searches for views and view models: this program's assembly and
        /// the one that holds UiWindow.
        /// </summary>
        protected override IEnumerable<Assembly> SelectAssemblies() =>
            new[] { typeof(AppBootstrapper).Assembly, typeof(UiWindow).Assembly };

        /// <summary>
        /// IWindowManager resolves to the shared instance; any other service falls back to the base
        /// lookup.
        /// </summary>
        protected override object GetInstance(Type service, string key) =>
            service == typeof(IWindowManager) ? _windowManager : base.GetInstance(service, key);

        protected override async void OnStartup(object sender, StartupEventArgs e)
        {
            var arguments = new ProgramArguments(e.Args);
            // Started outside the try block, before anything that may fail, so the catch below can
            // log.
            Logger.Initialize(_app.DebugLogFolder, _app.ProgramShortName);

            var edition = _app.DefaultEdition;
            // Accepts "-edition Advanced", "-edition advanced" or "-edition=advanced", ignoring
            // case. A missing or unparsable value keeps the default edition, Advanced.
            if (arguments.TryGetNamedParameter("-edition", out string editionText) &&
                Enum.TryParse(editionText, true, out ProgramOptions.ProgramEdition chosen))
                edition = chosen;
            _programOptions = new ProgramOptions(edition);
            if (arguments.CheckCommandLineArgument("-test"))
                _programOptions.IsTestMode = true;

            const string releaseType = "Release";
            const string copyright = "Copyright IxdeVik";
            var version = new ApplicationVersion(Version.Major, Version.Minor, Version.Build, releaseType, copyright);
            var splash = new SplashScreenController(Version.Major, Version.Minor, Version.Build, releaseType, copyright, _programOptions.ProgramName);

            try
            {
                splash.ProgressText = "Loading skin";
                // The Default skin, built from these three style dictionaries.
                _skinManager = new SkinManager("Default", new List<string>
                {
                    "/P1Infrastructure;component/StyleApp.xaml",
                    "/P1Infrastructure;component/StyleButton.xaml",
                    "/P1Infrastructure;component/StyleListBox.xaml",
                });
                // The touch editions show the Touch variant of a view where there is one.
                if (_programOptions.EnableTouchUI)
                    ViewLocator.NameTransforms.Add(TouchViewName);

                splash.ProgressText = "Loading settings";
                var uiConfiguration = new UiConfigurationEventGroup(_programOptions.EnableSelectRecipes,
                    _programOptions.EnablePlacingOutputfilesNextToSourceFiles, _programOptions.EnableProcessing);
                // The -debug switch turns debug mode on after the group is built from the
                // edition's options.
                if (arguments.CheckCommandLineArgument("-debug"))
                    uiConfiguration.IsDebugMode.Data = true;
                var cameraEventGroup = new CameraEventGroup();
                var projectEventGroup = new ProjectEventGroup();
                var adjustmentsEventGroup = new AdjustmentsEventGroup();
                // Two files. Settings.json holds the Settings and Camera groups registered here.
                // CameraSettings.json is passed to the camera manager and to the main view model,
                // which use it under the CameraSettings group.
                _settingsStorage = new DataEventStorage(Path.Combine(_app.ConfigFolder, "Settings.json"));
                RegisterSettings(_settingsStorage, uiConfiguration, SettingsGroup);
                RegisterSettings(_settingsStorage, cameraEventGroup, CameraGroup);
                _cameraSettingsStorage = new DataEventStorage(Path.Combine(_app.ConfigFolder, "CameraSettings.json"));

                splash.ProgressText = "Starting processing";
                var projectManager = new ProjectManager(_programOptions.EnableAddImages);
                // The processing chain is built bottom up: the calibration manager feeds the
                // distributed process manager, both feed the process manager, and that feeds the
                // preview generator. Each object needs the one before it.
                var calibrationManager = new GeometricCalibrationManager(Path.Combine(_app.GeometricCalibrationsFolder, "Calibrations.json"));
                var distributedProcessManager = new DistributedProcessManager(calibrationManager);
                // The process manager gets a factory for progress bars, so it can open one for
                // each job with its own title and cancel action.
                var processManager = new ProcessManager(distributedProcessManager, calibrationManager, (title, cancel) => ProgressBar.Create(title, cancel));
                var previewGenerator = new PreviewGenerator(processManager);
                var fileCopyManager = new FileCopyManager(uiConfiguration);
                // Processing recipes are read from the Recipes folder beside the program's
                // binaries, not from the user's RecipeFolder.
                var processRecipeManager = new ProcessRecipeManager(Path.Combine(AppContext.BaseDirectory, "Recipes"), uiConfiguration, _programOptions.EnableSelectRecipes);

                splash.ProgressText = "Starting camera support";
                // These camera services are created in every edition and handed to the main view
                // model even when there is no camera manager.
                var firmwareService = CameraServicesFactory.CreateFirmwareService();
                var timeSyncService = CameraServicesFactory.CreateTimeSyncService();
                var propertyService = CameraServicesFactory.CreatePropertyService();
                var hwTriggerService = CameraServicesFactory.CreateHwTriggerService();
                CameraManager cameraManager = null;
                CaptureManager captureManager = null;
                // Without camera support or Aerial, the camera and capture managers stay null and
                // are passed on as null. The log services are then never created.
                if (_programOptions.EnableCameraSupport || _programOptions.EnableAerial)
                {
                    cameraManager = new CameraManager(new AlarmManager(), hwTriggerService, CameraServicesFactory.CreateFocusControlService(),
                        cameraEventGroup, _cameraSettingsStorage, CameraSettingsGroup);
                    captureManager = cameraManager.CaptureManager;
                    // The image ID / EXIF logs and the no-GPS alarm follow their settings.
                    _imageLogService = new ImageLogService(cameraManager);
                    Follow(cameraEventGroup.EnableImageIdLog, on => _imageLogService.EnableImageIdLog = on);
                    Follow(cameraEventGroup.EnableExifLog, on => _imageLogService.EnableExifLog = on);
                    _imageFileCheckService = new ImageFileCheckService(cameraManager);
                    Follow(cameraEventGroup.EnableNoGpsAlarm, on => _imageFileCheckService.EnableNoGpsCheck = on);
                }

                // Null when the edition has no card support.
                ICardMonitor cardMonitor = _programOptions.EnableCardSupport ? new CardMonitor(uiConfiguration) : null;
                var fileHelper = new FileHelper();
                var logicalDriveHelper = new LogicalDriveCardHelper(projectManager, fileHelper, uiConfiguration);
                // The test manager receives the arguments so it can read its own parameters.
                var testManager = new TestManager(projectManager, processManager, fileHelper, logicalDriveHelper, uiConfiguration, arguments);

                // A malformed server value makes the Uri constructor throw; the catch below then
                // ends the program.
                var server = arguments.GetNamedParameter("-registrationServer") ?? DefaultRegistrationServer;
                // The version is sent as "major.minor", for example 3.1.
                _registrationService = new RegistrationService(_app.ProgramShortName, version.major + "." + version.minor, _app.RegistrationFolder, new Uri(server));

                // Opening the registration window from the main window passes mustRegister false,
                // so closing it there never ends the program.
                Action openRegisterWindow = _programOptions.EnableAerial ? OpenLicenseWindow : () => OpenRegistrationWindow(false);
                var mainViewModel = new MainViewModel(_programOptions.ProgramName, _programOptions, _keyboardManager, _windowManager,
                    cardMonitor, logicalDriveHelper, version, Terminate, uiConfiguration, cameraEventGroup, _cameraSettingsStorage,
                    CameraSettingsGroup, projectEventGroup, adjustmentsEventGroup, projectManager, processManager, previewGenerator,
                    fileCopyManager, cameraManager, captureManager, firmwareService, timeSyncService, propertyService, hwTriggerService,
                    testManager, calibrationManager, processRecipeManager, arguments, _programOptions.IsTestMode ? "(Test Mode)" : string.Empty,
                    _registrationService, openRegisterWindow, _settingsStorage);

                // The splash is closed before the main window is shown.
                splash.CloseSplashScreen();
                await _windowManager.ShowWindowAsync(mainViewModel);
                // If showing the main view model did not set MainWindow, the first open window
                // takes that role.
                if (Application.Current.MainWindow == null)
                    Application.Current.MainWindow = Application.Current.Windows.OfType<Window>().FirstOrDefault();

                // The registration check runs only after the main window is up, with mustRegister
                // true.
                if (!_programOptions.EnableAerial && !_registrationService.IsRegistered)
                    OpenRegistrationWindow(true);
            }
            catch (Exception exception)
            {
                // Any startup failure is logged and shown, then the program is ended.
                Logger.LogError(exception, "The program could not start");
                splash.CloseSplashScreen();
                MessageBox.Show(exception.Message, _app.ProgramName, MessageBoxButton.OK, MessageBoxImage.Error);
                Terminate();
            }
        }

        protected override void OnUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            // Only logs. The event is not marked handled.
            Logger.LogError(e.Exception, "Unhandled exception");
        }

        /// <summary>"A.B.AlarmView" gives "A.B.Touch.AlarmView".</summary>
        internal static string TouchViewName(string viewName)
        {
            // For "A.B.AlarmView", the last dot is at index 3, so the result is "A.B" + ".Touch" +
            // ".AlarmView". A name without a dot, such as "AlarmView", becomes "Touch.AlarmView".
            var dot = viewName.LastIndexOf('.');
            return dot < 0 ? "Touch." + viewName : viewName.Substring(0, dot) + ".Touch" + viewName.Substring(dot);
        }

        /// <summary>Applies a setting now and whenever it changes.</summary>
        private static void Follow(DataEvent<bool> setting, Action<bool> apply)
        {
            // Applies the current value at once. Each later change rereads setting.Data and
            // applies it again.
            apply(setting.Data);
            setting.Subscribe(new SettingChange(() => apply(setting.Data)));
        }

        private sealed class SettingChange(Action changed) : IDataEventHandler
        {
            /// <summary>
            /// Ignores the client id and the event and just runs the callback.
            /// </summary>
            public void HandleDataEvent(int clientId, DataEventBase dataEvent) => changed();
        }

        /// <summary>Keeps every setting of the group in the storage (so it is saved, restored, imported and exported).</summary>
        private static void RegisterSettings(DataEventStorage storage, object eventGroup, string group)
        {
            // Registers each public instance property whose type derives from DataEventBase and
            // whose value is not null, under its property name within the group. Other properties
            // are ignored.
            foreach (var property in eventGroup.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (typeof(DataEventBase).IsAssignableFrom(property.PropertyType) && property.GetValue(eventGroup) is DataEventBase dataEvent)
                    storage.RegisterDataEvent(dataEvent, property.Name, group);
            }
        }

        /// <summary>
        /// The registration window. At start (mustRegister) closing it, by Cancel or by the window,
        /// ends an unregistered program when the view model says so.
        /// </summary>
        private async void OpenRegistrationWindow(bool mustRegister)
        {
            var registration = new UiRegistrationViewModel(_registrationService);
            var window = new UiWindowViewModel("Registration", "Registration", _keyboardManager, registration);
            registration.WindowViewModel = window;
            // Shared by both close paths, so the dialog is closed only once.
            var isClosing = false;
            // Raised by the view model. It closes the window unless a close is already under way,
            // then ends the program only if the handler asks to terminate, this is the startup
            // prompt, and the program is still unregistered.
            registration.OnCloseAction += terminate =>
            {
                if (!isClosing)
                {
                    isClosing = true;
                    // Not awaited; the terminate check below runs straight away.
                    window.TryCloseAsync();
                }
                if (terminate && mustRegister && !_registrationService.IsRegistered)
                    Terminate();
            };
            // Returns once the dialog is closed, by either path.
            await _windowManager.ShowDialogAsync(window);
            // The window's own close box goes through the view model's OnClose, as Cancel does.
            if (!isClosing)
            {
                // Set before OnClose, so a close request raised from it does not close the dialog
                // a second time while the terminate check still runs.
                isClosing = true;
                registration.OnClose();
            }
        }

        private async void OpenLicenseWindow()
        {
            // Aerial's counterpart of the registration window. Closing it has no further effect
            // here.
            await _windowManager.ShowDialogAsync(new LicenseViewModel(_keyboardManager, _programOptions.ProgramName));
        }

        private void Terminate()
        {
            // Termination begins before WPF shutdown.
            Termination.BeginTerminate();
            Application.Current.Shutdown();
        }
    }
}
