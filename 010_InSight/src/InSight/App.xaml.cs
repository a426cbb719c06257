/*
 * Gives the program its identity and its folder set, all worked out once in the constructor. It
 * resolves a root named after the program under the user's local application data, creates each
 * folder if it is missing, registers itself as the current application context, and then hands
 * over to the bootstrapper. Every folder property but CurrentProject is fixed after construction.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;

namespace InSight
{
    /// <summary>
    /// The program: its identity and folders (IApplicationContext), started by AppBootstrapper.
    /// The folders live under the user's local application data, in a folder named after the program.
    /// </summary>
    public partial class App : Application, IApplicationContext
    {
        private readonly AppBootstrapper _bootstrapper;

        public App()
        {
            InitializeComponent();
            // Set first, so the context is in place before the bootstrapper is created and
            // initialized at the end of this constructor.
            IApplicationContext.Current = this;
            var root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), ProgramName);
            // Checked before the Config folder is created on the next line. After that call the
            // folder always exists, so this test would always be false.
            FirstTimeRun = !Directory.Exists(Path.Combine(root, "Config"));
            ConfigFolder = Folder(root, "Config");
            ConfigBackupFolder = Folder(root, "Config", "Backup");
            DebugLogFolder = Folder(root, "Logs");
            RecipeFolder = Folder(root, "Recipes");
            GeometricCalibrationsFolder = Folder(root, "Calibrations");
            // The temporary folder is under the system temp path, not under the program root.
            TempFolder = Folder(Path.GetTempPath(), ProgramName);
            ColorProfileFolder = Folder(root, "ColorProfiles");
            FilmCurveFolder = Folder(root, "FilmCurves");
            RegistrationFolder = Folder(root, "Registration");
            CameraLogFolder = Folder(root, "CameraLogs");
            // Starts as the Project folder under the root; it is settable so another project
            // folder can take its place.
            CurrentProject = Folder(root, "Project");
            _bootstrapper = new AppBootstrapper(this);
        }

        public ProgramType ProgramId => ProgramType.InSight;

        public ProgramOptions.ProgramEdition DefaultEdition => ProgramOptions.ProgramEdition.Advanced;

        public string ProgramName => "InSight";

        public string ProgramShortName => "InSight";

        public bool FirstTimeRun { get; }

        public string ConfigFolder { get; }

        public string ConfigBackupFolder { get; }

        public string DebugLogFolder { get; }

        public string RecipeFolder { get; }

        /// <summary>The folder of the open project (its database ProjectData.insight).</summary>
        public string? CurrentProject { get; set; }

        public string GeometricCalibrationsFolder { get; }

        public string TempFolder { get; }

        public string ColorProfileFolder { get; }

        public string FilmCurveFolder { get; }

        public string RegistrationFolder { get; }

        public string CameraLogFolder { get; }

        /// <summary>Brings every window back onto the primary screen, at its default place.</summary>
        public void RestoreWindowsPositions()
        {
            foreach (Window window in Windows.OfType<Window>().ToList())
            {
                // A maximized or minimized window is made normal first, so the Left and Top set
                // below take effect.
                if (window.WindowState != WindowState.Normal)
                    window.WindowState = WindowState.Normal;
                // The size is clamped to the work area only for the centring; the window is not
                // resized. In a 1920-wide work area starting at 0, a 2560-wide window gets Left 0
                // and an 800-wide one gets Left (1920 − 800) / 2 = 560.
                var width = Math.Min(window.ActualWidth, SystemParameters.WorkArea.Width);
                var height = Math.Min(window.ActualHeight, SystemParameters.WorkArea.Height);
                window.Left = SystemParameters.WorkArea.Left + (SystemParameters.WorkArea.Width - width) / 2;
                window.Top = SystemParameters.WorkArea.Top + (SystemParameters.WorkArea.Height - height) / 2;
            }
        }

        /// <summary>
        /// Creates the directory, including any missing parents. An existing one is left as it is,
        /// so every start returns the same path.
        /// </summary>
        private static string Folder(params string[] parts)
        {
            var path = Path.Combine(parts);
            Directory.CreateDirectory(path);
            return path;
        }
    }
}
