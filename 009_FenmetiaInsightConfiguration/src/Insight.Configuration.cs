/*
 * Loads configuration objects from XML configuration files, folders and .xdfx zip archives into
 * typed collections held by one shared ConfigurationManager instance. Reset builds a new instance
 * and calls ReloadAllFiles, which loads the menu file, the configuration folder, the archives, the
 * providers and configuration files, the file paths listed inside the loaded configuration, and
 * finally the common application data folders. Each source goes through LoadFile, which can
 * validate the XML, then parses it and passes its RootInfo to AddChildItems. AddChildItems either
 * adds each object or merges it into one already loaded with the same name, so load order matters:
 * base definitions must be loaded before the extensions and inheritors that refer to them.
 * LoadedFilePathInfos records each loaded source so duplicate file paths are skipped and file
 * timestamps can be reported, and WatcherChanged forwards file system events for configuration
 * extensions through the static FileChanged event.
 */
#define CONTRACTS_FULL

namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.IO;
    using System.Linq;
    using System.Threading;

    using Ionic.Zip;



    // ReSharper disable once CheckNamespace
    public sealed partial class ConfigurationManager
    {
        #region Fields

        private ConfigurationNodeCollection<MessageInfo> _MessageInfos;

        private NamedConfigurationNodeCollection<DataProviderInfo> _DataProviderInfos;

        private ConfigurationNodeCollection<SubstitutionInfo> _SubstitutionInfos;

        private NamedConfigurationNodeCollection<MenuItemInfo> _MenuItemInfos;

        private NamedConfigurationNodeCollection<LicenseInfo> _LicenseInfos;

        private NamedConfigurationNodeCollection<ConnectionInfo> _ConnectionInfos;

        private NamedConfigurationNodeCollection<ControlDefinitionInfo> _ControlDefinitionInfos;

        private NamedConfigurationNodeCollection<Function> _FunctionInfos;

        private NamedConfigurationNodeCollection<DrillDown> _DrilldownInfos;

        private NamedConfigurationNodeCollection<Visualisation> _VisualisationInfos;

        private NamedConfigurationNodeCollection<Table> _TableInfos;

        private NamedConfigurationNodeCollection<List> _ListInfos;

        private NamedConfigurationNodeCollection<Column> _ColumnInfos;

        private NamedConfigurationNodeCollection<Query> _QueryInfos;

        private NamedConfigurationNodeCollection<Parameter> _ParameterInfos;

        private NamedConfigurationNodeCollection<Category> _CategoryInfos;

        private NamedConfigurationNodeCollection<FeatureInfo> _FeatureInfos;

        /// <summary>
        /// Filled only by LoadFeatureFile, and kept apart from FeatureInfos, which comes from the
        /// configuration file. Clear empties neither feature collection.
        /// </summary>
        private NamedConfigurationNodeCollection<FeatureInfo> _DefaultFeatureInfos;

        private ConfigurationNodeCollection<FilePathInfo> _FilePathInfos;

        private ConfigurationNodeCollection<SMTPSettingsInfo> _SMTPSettings;

        private DBModelCollection _DBModels;

        /// <summary>
        /// Each file, folder or archive path that has been loaded. IsFilePathLoaded checks against
        /// these paths, and GetLoadedFilesMetadata builds on them.
        /// </summary>
        private List<LoadedFilePathInfo> _LoadedFilePathInfos;

        private DisposableList<FileSystemWatcher> _Watchers;

        /// <summary>
        /// Replaced by Reset only after the new instance has fully loaded. The Instance getter may
        /// instead create an instance that has no files loaded.
        /// </summary>
        private static ConfigurationManager _instance;

        /// <summary>
        /// LoadXDFXFiles searches with the literal pattern "*.xdfx", which matches this value.
        /// LoadFolder leaves files with this extension out.
        /// </summary>
        public const string ZipExtension = ".xdfx";

        /// <summary>
        /// WatcherChanged counts a rename whose resulting path ends in this extension as a relevant
        /// change, even though the extension is not in ConfigFilters.
        /// </summary>
        public const string DeletedExtension = ".deleted";

        /// <summary>
        /// Files and archive entries with these extensions are schema-checked through
        /// XMLManager.IsValid before loading. Files with the other configuration extensions load
        /// without that check.
        /// </summary>
        public static readonly IEnumerable<string> InsightStudioFilters = new[]
                                                                              {
                                                                                  ".category", ".column", ".condition", ".function", 
                                                                                  ".list", ".message", ".parameter", ".query", 
                                                                                  ".substitution", ".table", ".visualisation", ".datamodel"
                                                                              };

        /// <summary>
        /// Union keeps the studio extensions first, followed by the three extra ones. This order
        /// decides which filter FirstOrDefault returns when LoadZipFile matches an archive entry.
        /// </summary>
        public static readonly IEnumerable<string> ConfigFilters = InsightStudioFilters.Union(new[] { ".xdf", ".menu", ".controldefinition" });

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Sets up only empty collections and loads nothing, so Clear, AddChildItems and the load
        /// methods can run on a new instance without null checks.
        /// </summary>
        private ConfigurationManager()
        {
            MessageInfos = new ConfigurationNodeCollection<MessageInfo>();
            DataProviderInfos = new NamedConfigurationNodeCollection<DataProviderInfo>();
            SubstitutionInfos = new ConfigurationNodeCollection<SubstitutionInfo>();
            MenuItemInfos = new NamedConfigurationNodeCollection<MenuItemInfo>();
            LicenseInfos = new NamedConfigurationNodeCollection<LicenseInfo>();
            ConnectionInfos = new NamedConfigurationNodeCollection<ConnectionInfo>();
            ControlDefinitionInfos = new NamedConfigurationNodeCollection<ControlDefinitionInfo>();
            FunctionInfos = new NamedConfigurationNodeCollection<Function>();
            DrilldownInfos = new NamedConfigurationNodeCollection<DrillDown>();
            TableInfos = new NamedConfigurationNodeCollection<Table>();
            ListInfos = new NamedConfigurationNodeCollection<List>();
            VisualisationInfos = new NamedConfigurationNodeCollection<Visualisation>();
            ColumnInfos = new NamedConfigurationNodeCollection<Column>();
            QueryInfos = new NamedConfigurationNodeCollection<Query>();
            ParameterInfos = new NamedConfigurationNodeCollection<Parameter>();
            CategoryInfos = new NamedConfigurationNodeCollection<Category>();
            FeatureInfos = new NamedConfigurationNodeCollection<FeatureInfo>();
            DefaultFeatureInfos = new NamedConfigurationNodeCollection<FeatureInfo>();
            FilePathInfos = new ConfigurationNodeCollection<FilePathInfo>();
            SMTPSettings = new ConfigurationNodeCollection<SMTPSettingsInfo>();
            DBModels = new DBModelCollection();
            LoadedFilePathInfos = new List<LoadedFilePathInfo>();
            Watchers = new DisposableList<FileSystemWatcher>();
        }

        #endregion

        #region Public Events

        /// <summary>
        /// Static, so a handler receives events from every watcher. The sender is the
        /// FileSystemWatcher that detected the change.
        /// </summary>
        public static event FileChangedEventHandler FileChanged;

        #endregion

        #region Properties

        public ConfigurationNodeCollection<MessageInfo> MessageInfos
        {
            get
            {
                return _MessageInfos;
            }

            set
            {
                _MessageInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<DataProviderInfo> DataProviderInfos
        {
            get
            {
                return _DataProviderInfos;
            }

            set
            {
                _DataProviderInfos = value;
            }
        }

        public ConfigurationNodeCollection<SubstitutionInfo> SubstitutionInfos
        {
            get
            {
                return _SubstitutionInfos;
            }

            set
            {
                _SubstitutionInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<MenuItemInfo> MenuItemInfos
        {
            get
            {
                return _MenuItemInfos;
            }

            set
            {
                _MenuItemInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<LicenseInfo> LicenseInfos
        {
            get
            {
                return _LicenseInfos;
            }

            set
            {
                _LicenseInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<ConnectionInfo> ConnectionInfos
        {
            get
            {
                return _ConnectionInfos;
            }

            set
            {
                _ConnectionInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<ControlDefinitionInfo> ControlDefinitionInfos
        {
            get
            {
                return _ControlDefinitionInfos;
            }

            set
            {
                _ControlDefinitionInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Function> FunctionInfos
        {
            get
            {
                return _FunctionInfos;
            }

            set
            {
                _FunctionInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<DrillDown> DrilldownInfos
        {
            get
            {
                return _DrilldownInfos;
            }

            set
            {
                _DrilldownInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Table> TableInfos
        {
            get
            {
                return _TableInfos;
            }

            set
            {
                _TableInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<List> ListInfos
        {
            get
            {
                return _ListInfos;
            }

            set
            {
                _ListInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Visualisation> VisualisationInfos
        {
            get
            {
                return _VisualisationInfos;
            }

            set
            {
                _VisualisationInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Column> ColumnInfos
        {
            get
            {
                return _ColumnInfos;
            }

            set
            {
                _ColumnInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Query> QueryInfos
        {
            get
            {
                return _QueryInfos;
            }

            set
            {
                _QueryInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Parameter> ParameterInfos
        {
            get
            {
                return _ParameterInfos;
            }

            set
            {
                _ParameterInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<Category> CategoryInfos
        {
            get
            {
                return _CategoryInfos;
            }

            set
            {
                _CategoryInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<FeatureInfo> FeatureInfos
        {
            get
            {
                return _FeatureInfos;
            }

            set
            {
                _FeatureInfos = value;
            }
        }

        public NamedConfigurationNodeCollection<FeatureInfo> DefaultFeatureInfos
        {
            get
            {
                return _DefaultFeatureInfos;
            }

            set
            {
                _DefaultFeatureInfos = value;
            }
        }

        public ConfigurationNodeCollection<FilePathInfo> FilePathInfos
        {
            get
            {
                return _FilePathInfos;
            }

            set
            {
                _FilePathInfos = value;
            }
        }

        public ConfigurationNodeCollection<SMTPSettingsInfo> SMTPSettings
        {
            get
            {
                return _SMTPSettings;
            }

            set
            {
                _SMTPSettings = value;
            }
        }

        public DBModelCollection DBModels
        {
            get
            {
                return _DBModels;
            }

            set
            {
                _DBModels = value;
            }
        }

        public List<LoadedFilePathInfo> LoadedFilePathInfos
        {
            get
            {
                return _LoadedFilePathInfos;
            }

            set
            {
                _LoadedFilePathInfos = value;
            }
        }

        private DisposableList<FileSystemWatcher> Watchers
        {
            get
            {
                return _Watchers;
            }

            set
            {
                _Watchers = value;
            }
        }

        /// <summary>
        /// Recomputed on each enumeration, so it always reflects the current contents of
        /// LoadedFilePathInfos.
        /// </summary>
        public IEnumerable<string> LoadedFilePathStrings
        {
            get
            {
                return LoadedFilePathInfos.Select(item => item.FilePath);
            }
        }

        /// <summary>
        /// Takes the customer name from the first licence only. With no licences loaded the result
        /// is the product name followed by " - (test)".
        /// </summary>
        public string AppAndCustomerName
        {
            get
            {
                var mainLicense = LicenseInfos.FirstOrDefault();
                var customerName = mainLicense != null ? mainLicense.Customer.Name : "(test)";

                return AppSettingshelpers.ProductName + " - " + customerName;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// True when a recorded path equals the given path, or its mapped-network resolution,
        /// exactly. The comparison is ordinal and case-sensitive, so a stored "D:\Config" does not
        /// match "d:\config" or "D:\Config\".
        /// </summary>
        private bool IsFilePathLoaded(FilePathInfo filepath)
        {
            // Don't load file paths already loaded
            // Seems to be a bit of an issue with different drives or names
            foreach (var loadedFile in LoadedFilePathInfos)
            {
                if (String.Compare(loadedFile.FilePath, filepath.FilePath, StringComparison.Ordinal) == 0
                    || String.Compare(loadedFile.FilePath, RegistryManager.ResolveMappedNetworkPath(filepath.FilePath), StringComparison.Ordinal) == 0)
                {
                    return true;
                }
            }

            return false;
        }

        #endregion

        #region Event Methods

        /// <summary>
        /// Returns an empty list when the path is null, empty or not an existing directory.
        /// Otherwise it runs one top-level GetFiles per configuration extension. Because
        /// Directory.GetFiles treats a three-character extension pattern as a prefix, "*.xdf" also
        /// returns .xdfx archives; LoadFolder drops these by extension.
        /// </summary>
        private static ICollection<FileInfo> getConfigurationFileInfos(string filePath)
        {
            var files = new List<FileInfo>();

            if (!String.IsNullOrEmpty(filePath))
            {
                var directoryInfo = new DirectoryInfo(filePath);

                if (directoryInfo.Exists)
                {
                    foreach (var extension in ConfigFilters)
                    {
                        files.AddRange(directoryInfo.GetFiles("*" + extension, SearchOption.TopDirectoryOnly));
                    }
                }
            }

            return files;
        }

        /// <summary>
        /// Runs on a file system watcher thread. It raises FileChanged only for paths with a
        /// configuration extension, the archive extension, or a rename to the deleted extension.
        /// Extension checks are ordinal and case-sensitive, so ".XDF" does not qualify.
        /// </summary>
        private static void WatcherChanged(object sender, FileSystemEventArgs e)
        {
            // Hack to fix change of watcher thread has been aborted - couldn't determine cause
            if (Thread.CurrentThread.Name == null)
            {
                // Only names the thread when it has no name, because a thread name can be set just
                // once.
                Thread.CurrentThread.Name = "FileWatcherThread";
            }

            var change = false;

            // Get the path of the file that changed - applies to new file and renamed file, new filename not available
            var path = e.FullPath;

            // Create file info object from path of file that changed so the extension can be determined
            var fileInfo = new FileInfo(path);

            // If change is rename and the new file has been renamed
            if (e.ChangeType == WatcherChangeTypes.Renamed)
            {
                // For a rename, FullPath holds the resulting path. "Report.query" renamed to
                // "Report.deleted" therefore gives the extension ".deleted" and sets change to
                // true.
                change = String.Compare(fileInfo.Extension, DeletedExtension, StringComparison.Ordinal) == 0;
            }

            if (ConfigFilters.Contains(fileInfo.Extension) ||
                String.Compare(fileInfo.Extension, ZipExtension, StringComparison.Ordinal) == 0 || change)
            {
                var watcher = (FileSystemWatcher)sender;

                // Set the enable raising events to false to stop subsequent change events firing.
                watcher.EnableRaisingEvents = false;

                // Copies the delegate to a local first, so an unsubscribe on another thread
                // between the null check and the call cannot leave a null to invoke.
                var handler = FileChanged;

                if (handler != null)
                {
                    handler(sender, e);
                }

                watcher.EnableRaisingEvents = true;
            }
        }

        #endregion

        /// <summary>
        /// Loads everything into a separate instance before assigning it. If ReloadAllFiles throws,
        /// _instance keeps the previous configuration and the exception reaches the caller.
        /// </summary>
        public static void Reset()
        {
            var s7ConfigurationManager = new ConfigurationManager();

            s7ConfigurationManager.ReloadAllFiles();

            _instance = s7ConfigurationManager;
        }

        /// <summary>
        /// Creates an instance on first use without calling ReloadAllFiles, so its collections stay
        /// empty until Reset or a Load method is called.
        /// </summary>
        public static ConfigurationManager Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new ConfigurationManager();
                }

                return _instance;
            }
        }

        /// <summary>
        /// Maps each file to its last write time. A recorded path ending in the archive extension
        /// that still exists maps to itself. Any other path is treated as a folder and expanded to
        /// its configuration files. A single loaded file such as the providers file is not a
        /// directory, so it adds no entry.
        /// </summary>
        public IDictionary<string, DateTime> GetLoadedFilesMetadata()
        {
            var filesMetadata = new Dictionary<string, DateTime>();

            foreach (var path in LoadedFilePathStrings)
            {
                if (path.EndsWith(ZipExtension) && File.Exists(path))
                {
                    // Several recorded paths can resolve to the same file, for example a folder
                    // listed twice. The first timestamp is kept instead of Add throwing on a
                    // duplicate key.
                    if (!filesMetadata.ContainsKey(path))
                    {
                        filesMetadata.Add(path, new FileInfo(path).LastWriteTime);
                    }
                }
                else
                {
                    foreach (var file in getConfigurationFileInfos(path))
                    {
                        if (!filesMetadata.ContainsKey(file.FullName))
                        {
                            filesMetadata.Add(file.FullName, file.LastWriteTime);
                        }
                    }
                }
            }

            return filesMetadata;
        }

        /// <summary>
        /// Loads every top-level archive in the folder and does nothing when the folder is missing.
        /// An archive is recorded only when LoadZipFile returns true. A broken archive throws from
        /// LoadZipFile and stops the remaining archives from loading.
        /// </summary>
        private void LoadXDFXFiles(string path)
        {
            if (Directory.Exists(path))
            {
                var info = new DirectoryInfo(path);

                foreach (var file in info.GetFiles("*.xdfx", SearchOption.TopDirectoryOnly))
                {
                    var filePath = file.FullName;

                    if (LoadZipFile(filePath))
                    {
                        LoadedFilePathInfos.Add(new LoadedFilePathInfo(filePath, true));
                    }
                }
            }
        }

        /// <summary>
        /// Both required files are checked before anything is cleared. If either is missing, first
        /// as given and then with its mapped network path resolved, an InsightException is thrown
        /// and nothing is loaded. The steps run in a fixed order so that later sources can extend
        /// or inherit from objects loaded earlier.
        /// </summary>
        private void ReloadAllFiles()
        {
            var providersFile = new ConfigurationFile(RegistryManager.ProviderFile);
            var configurationFile = new ConfigurationFile(RegistryManager.ConfigurationFile);

            if (!File.Exists(providersFile.FullName))
            {
                providersFile.FullName = RegistryManager.ResolveMappedNetworkPath(providersFile.FullName);
                if (!File.Exists(providersFile.FullName))
                {
                    throw new InsightException("Provider file does not exist or is not configured.");
                }
            }

            if (!File.Exists(configurationFile.FullName))
            {
                configurationFile.FullName = RegistryManager.ResolveMappedNetworkPath(configurationFile.FullName);
                if (!File.Exists(configurationFile.FullName))
                {
                    throw new InsightException("Configuration file does not exist or is not configured.");
                }
            }

            // Clear previous files
            LoadedFilePathInfos.Clear();
            // Clear does not empty FilePathInfos or either feature collection. This method runs on
            // a newly constructed instance from Reset, where those collections are already empty.
            Clear();

            // Load the menu file
            if (String.Compare(RegistryManager.MenuFile, "", StringComparison.Ordinal) != 0)
            {
                var menuFile = new ConfigurationFile(RegistryManager.MenuFile);

                if (LoadFile(menuFile))
                {
                    LoadedFilePathInfos.Add(new LoadedFilePathInfo(menuFile.FullName));
                }
            }

            // Load configuration path
            if (!String.IsNullOrWhiteSpace(RegistryManager.ConfigPath))
            {
                LoadFolder(RegistryManager.ConfigPath);
                // Recorded without a trailing backslash. A FilePathInfo for "X:\Cfg" then matches
                // it in IsFilePathLoaded, but one for "X:\Cfg\" does not.
                LoadedFilePathInfos.Add(new LoadedFilePathInfo(RegistryManager.ConfigPath.TrimEnd('\\')));
            }

            LoadXDFXFiles(RegistryManager.InstallPath);
            // Looks in a culture subfolder of the install path named by the three-letter ISO
            // language of the current thread's culture, for example "eng" under an English
            // culture. A missing subfolder is skipped.
            LoadXDFXFiles(Path.Combine(RegistryManager.InstallPath, Thread.CurrentThread.CurrentCulture.ThreeLetterISOLanguageName));

            if (LoadFile(providersFile))
            {
                LoadedFilePathInfos.Add(new LoadedFilePathInfo(providersFile.FullName));
            }

            if (LoadFile(configurationFile))
            {
                LoadedFilePathInfos.Add(new LoadedFilePathInfo(configurationFile.FullName));
            }

            // FilePathInfos was filled by AddChildItems from the files loaded above, mainly the
            // configuration file. This loop therefore has to come after those files are loaded.
            foreach (var filePath in FilePathInfos)
            {
                if (FileHelpers.IsRelativePath(filePath.FilePath))
                {
                    // A relative entry is resolved against the configuration file's location and
                    // written back into the FilePathInfo itself, so later readers see the absolute
                    // path.
                    filePath.FilePath = FileHelpers.GetAbsolutePath(filePath.FilePath, RegistryManager.ConfigurationFile);
                }

                if (filePath.IsEnabled && !IsFilePathLoaded(filePath))
                {
                    if (filePath.Type == FilePathType.ZIP)
                    {
                        LoadZipFile(filePath.FilePath);
                    }
                    else if (filePath.Type == FilePathType.Folder)
                    {
                        LoadFolder(filePath.FilePath);
                    }

                    // Recorded whether or not anything was found at the path. A later duplicate
                    // entry in FilePathInfos is therefore skipped by IsFilePathLoaded.
                    LoadedFilePathInfos.Add(new LoadedFilePathInfo(filePath.FilePath, true));
                }
            }

            LoadCommonAppDataFolder();
        }

        /// <summary>
        /// Checks three folders under the common application data folder, for example
        /// C:\ProgramData on Windows: the product name, "SmartView" and "Fenmetia". Each folder
        /// that exists loads its loose configuration files first, then its archives, and is then
        /// recorded.
        /// </summary>
        private void LoadCommonAppDataFolder()
        {
            var paths = new[]
            {
                AppSettingshelpers.ProductName,
                "SmartView",
                "Fenmetia"
            };

            var root = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);

            foreach (var path in paths)
            {
                var fullPath = Path.Combine(root, path);

                if (Directory.Exists(fullPath))
                {
                    LoadFolder(fullPath);
                    LoadXDFXFiles(fullPath);
                    LoadedFilePathInfos.Add(new LoadedFilePathInfo(fullPath, true));
                }
            }
        }

        /// <summary>
        /// Reloads only the configuration file. It first empties the five collections that
        /// AddChildItems fills from that file's connection, licence, file path, feature and SMTP
        /// sections. Entries in the reloaded FilePathInfos are not loaded here, unlike in
        /// ReloadAllFiles.
        /// </summary>
        public void ReloadConnectionFile()
        {
            var configurationFile = new ConfigurationFile(RegistryManager.ConfigurationFile);

            if (!File.Exists(configurationFile.FullName))
            {
                configurationFile.FullName = RegistryManager.ResolveMappedNetworkPath(configurationFile.FullName);
                if (!File.Exists(configurationFile.FullName))
                {
                    throw new InsightException("Configuration file does not exist or is not configured.");
                }
            }

            // Clear previous files
            ConnectionInfos.Clear();
            LicenseInfos.Clear();
            FilePathInfos.Clear();
            FeatureInfos.Clear();
            SMTPSettings.Clear();
            LoadFile(configurationFile);
        }

        /// <summary>
        /// The defaults are cleared before loading. If the file fails to load or defines no
        /// features, an InsightException is thrown and DefaultFeatureInfos stays empty.
        /// </summary>
        public void LoadFeatureFile()
        {
            this.DefaultFeatureInfos.Clear();

            var features = new ConfigurationFile(RegistryManager.FeatureFile);

            try
            {
                features.Load();
            }
            catch (Exception ex)
            {
                throw new InsightException("Error loading feature file.", ex);
            }

            if (features.RootInfo.Features == null)
            {
                throw new InsightException("No features in feature file.");
            }

            foreach (var feature in features.RootInfo.Features)
            {
                // Each default feature is marked read-only before it is added, setting it apart
                // from the editable features in FeatureInfos.
                feature.IsReadOnly = true;
                this.DefaultFeatureInfos.Add(feature);
            }
        }

        /// <summary>
        /// Empties the collections that configuration files fill. FeatureInfos,
        /// DefaultFeatureInfos, FilePathInfos and LoadedFilePathInfos are left as they are.
        /// </summary>
        public void Clear()
        {
            MessageInfos.Clear();
            DataProviderInfos.Clear();
            ConnectionInfos.Clear();
            ParameterInfos.Clear();
            MenuItemInfos.Clear();
            LicenseInfos.Clear();
            FunctionInfos.Clear();
            TableInfos.Clear();
            ListInfos.Clear();
            ColumnInfos.Clear();
            SubstitutionInfos.Clear();
            QueryInfos.Clear();
            CategoryInfos.Clear();
            VisualisationInfos.Clear();
            DrilldownInfos.Clear();
            SMTPSettings.Clear();
            DBModels.Clear();
            ControlDefinitionInfos.Clear();
        }

        /// <summary>
        /// Loads the configuration files held in a folder.
        /// </summary>
        /// <param name="filePath">The file path.</param>
        /// <exception cref="InsightException">A configuration file in the folder failed to load.</exception>
        public void LoadFolder(string filePath)
        {
            // An empty result covers both a missing folder and a folder with no configuration
            // files. The method then returns without error.
            var files = getConfigurationFileInfos(filePath);

            if (files.Count <= 0)
                return;

            // Archives are excluded here because they need LoadZipFile. Files are sorted by their
            // extension flag, with false before true, and then by name. As a result, every base
            // definition in the folder loads before any extension, so "b.query" loads before an
            // extending "a.query". Each file is read once for this sort key and again when it
            // loads.
            foreach (var file in files.Where(f => f.Extension != (ZipExtension)).OrderBy(f => new XMLManager(File.ReadAllText(f.FullName)).isExtension()).ThenBy(f => f.Name))
            {
                // Sleep(0) gives up the rest of the time slice to other ready threads between
                // files. It does not delay otherwise.
                Thread.Sleep(0);

                try
                {
                    LoadFile(
                        new ConfigurationFile(file.FullName), 
                        InsightStudioFilters.Contains(file.Extension, StringHelper.GetOrdinalComparer(false)));
                }
                catch (Exception ex)
                {
                    // Any failure, including a failed validation, is wrapped with the file and
                    // folder names. The first failure stops the remaining files in the folder from
                    // loading.
                    throw new InsightException(string.Format(ResourceHelper.GetString("Configuration", "Error_Loading_Config_File_In"), file.Name, filePath), ex);
                }
            }
        }

        /// <summary>
        /// Returns false only when the archive does not exist. Otherwise it returns true or throws
        /// an InsightException. Files already loaded from the archive before a failure stay in the
        /// collections.
        /// </summary>
        public bool LoadZipFile(string filePath)
        {
            if (File.Exists(filePath))
            {
                try
                {
                    using (var zipStream = ZipFile.Read(filePath))
                    {
                        // Makes two passes over the entries: pass 0 loads non-extension entries
                        // and pass 1 loads extension entries, each in file name order. Every base
                        // in the archive therefore loads before any extension, and each entry is
                        // extracted in both passes. Math.Min only caps the increment, and the loop
                        // ends once i passes 1.
                        for (var i = 0; i <= 1; i = System.Math.Min(i + 1, Int32.MaxValue)) 
                        {
                            foreach (var e in zipStream.OrderBy(f => f.FileName))
                            {
                                // Matches the end of the entry name against the configuration
                                // extensions, ignoring case. "Sales.QUERY" matches ".query", while
                                // "inner.xdfx" matches none, so archives nested inside this one
                                // are not loaded.
                                var matchingFilter = ConfigFilters.FirstOrDefault(configFilter => e.FileName.EndsWith(configFilter, StringComparison.CurrentCultureIgnoreCase));

                                if (matchingFilter != null)
                                {
                                    var validate = InsightStudioFilters.Contains(matchingFilter);

                                    using (var memoryStream = new MemoryStream())
                                    {
                                        try
                                        {
                                            e.Extract(memoryStream);
                                            // The stream has to be rewound after extraction, or
                                            // ConfigurationFile would start reading at its end.
                                            memoryStream.Seek(0, SeekOrigin.Begin);

                                            var configurationFile = new ConfigurationFile(memoryStream);
                                            
                                            var isExtension = new XMLManager(configurationFile.FileContents).isExtension();
                                            
                                            if ((i == 0 && !isExtension) || (i == 1 && isExtension))
                                            {
                                                LoadFile(configurationFile, validate);
                                            }

                                            memoryStream.Close();
                                        }
                                        catch (Exception ex)
                                        {
                                            // Uses the entry name up to its first dot, for example
                                            // "Sales" from "Sales.query". The outer catch then
                                            // wraps this exception again together with the archive
                                            // path.
                                            throw new InsightException(string.Format(ResourceHelper.GetString("Configuration", "Error_Loading_In"), e.FileName.Split('.')[0], new FileInfo(filePath).Name), ex);
                                        }
                                    }
                                }

                                Thread.Sleep(0);
                            }
                        }

                        return true;
                    }
                }
                catch (Exception ex)
                {
                    throw new InsightException(string.Format(ResourceHelper.GetString("Configuration", "Error_Loading_Config_File_X"), filePath), ex);
                }
            }

            return false;
        }

        /// <summary>
        /// Loads the stream without schema validation, as LoadFile's validate argument defaults to
        /// false.
        /// </summary>
        public void LoadStream(Stream stream)
        {
            var file = new ConfigurationFile(stream);
            LoadFile(file);
        }

        /// <summary>
        /// Returns false only for a null file. A failed validation throws a plain Exception, which
        /// is not wrapped here. Only an InvalidOperationException is wrapped with the file name,
        /// and other exceptions pass to the caller unchanged.
        /// </summary>
        public bool LoadFile(ConfigurationFile configFile, bool validate = false)
        {
            if (configFile != null)
            {
                try
                {
                    if (validate)
                    {
                        var xmlManager = new XMLManager(configFile.FileContents);
                        if (!xmlManager.IsValid()) throw new Exception(xmlManager.LastErrorMessage);
                    }

                    configFile.Load();

                    // Objects are merged into the collections only after the whole file has
                    // parsed. A parse failure therefore adds nothing from that file, but
                    // AddChildItems can still fail partway through.
                    AddChildItems(configFile.RootInfo);

                    return true;
                }
                catch (InvalidOperationException ex)
                {
                    throw new InsightException(string.Format(ResourceHelper.GetString("Configuration", "Error_Loading_X"), configFile.FileName), ex);
                }
            }

            return false;
        }

        /// <summary>
        /// Names are returned in the order FunctionInfos enumerates them, with their original case.
        /// </summary>
        public string[] FunctionNames()
        {
            var names = new List<string>();

            foreach (IFunction function in FunctionInfos)
            {
                names.Add(function.Name);
            }

            return names.ToArray();
        }

        [Pure]
        private void validateInsightObject(NamedConfigurationNode insightObject)
        {
            string objectTypeName;
            string pluralObjectTypeName;

            var xDIFObjectBase = insightObject as XDIFObjectBase;

            if (xDIFObjectBase == null)
            {
                // Types that are not XDIFObjectBase use their class name without "Info" in
                // messages, so DataProviderInfo is reported as "DataProvider", with a plural from
                // StringHelper.Pluralise.
                objectTypeName = insightObject.GetType().Name.Replace("Info", string.Empty);
                pluralObjectTypeName = StringHelper.Pluralise(objectTypeName);
            }
            else
            {
                objectTypeName = xDIFObjectBase.GetTypeDescription();
                pluralObjectTypeName = xDIFObjectBase.GetTypeDescription(true);
            }

            if (string.IsNullOrEmpty(insightObject.Name))
            {
                throw new InsightException(string.Format("Not all {0} have names defined.", pluralObjectTypeName));
            }

            if (insightObject is IXDIFObjectBase && insightObject.Name.Contains(" "))
            {
                throw new InsightException(string.Format("The {0} {1} does not  have a valid name - {0} names cannot contain spaces.", objectTypeName, insightObject.Name));
            }

            if (!insightObject.Extension)
            {
                if (FunctionInfos[insightObject.Name] != null || ListInfos[insightObject.Name] != null || TableInfos[insightObject.Name] != null
                    || VisualisationInfos[insightObject.Name] != null || DrilldownInfos[insightObject.Name] != null
                    || DataProviderInfos[insightObject.Name] != null || DBModels[insightObject.Name] != null)
                {
                    throw new InsightException(string.Format("Unable to add the {0} {1} as another object of the same name has already been loaded.", objectTypeName, insightObject.Name));
                }

                // The below is a temporary solution for Scorecard state migration. The previous names will be located in any extended object from the base scorecard
                var list = insightObject as IList;

                // A new object cannot take a name that a loaded list keeps as a previous name. If
                // the new object is itself an IList with previous names, none of them may overlap
                // a loaded list's previous names.
                foreach (var listInfo in ListInfos)
                {
                    if (listInfo.PreviousNames != null && listInfo.PreviousNames.Contains(insightObject.Name))
                    {
                        throw new InsightException(string.Format("Unable to add the {0} {1} as the object {2} already has a Previous Name of {3}.", objectTypeName, insightObject.Name, listInfo.Name, insightObject.Name));
                    }

                    if (listInfo.PreviousNames != null && list != null && list.PreviousNames != null)
                    {
                        var matchingPreviousName = list.PreviousNames.FirstOrDefault(nmci => listInfo.PreviousNames.Contains(nmci.Name));

                        if (matchingPreviousName != null)
                        {
                            throw new InsightException(string.Format("Unable to add the {0} {1} as the object {2} already has a Previous Name of {3}.", objectTypeName, insightObject.Name, listInfo.Name, matchingPreviousName.Name));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the configuration file.
        /// </summary>
        /// <param name="fileName">Name of the file.</param>
        /// <param name="load">Whether the file is loaded.</param>
        /// <returns></returns>
        public static ConfigurationFile GetConfigurationFile(string fileName, bool load = true)
        {
            var configFile = new ConfigurationFile(fileName);

            if (!File.Exists(configFile.FullName))
            {
                configFile.FullName = RegistryManager.ResolveMappedNetworkPath(configFile.FullName);
            }

            if (File.Exists(configFile.FullName))
            {
                if (load)
                {
                    try
                    {
                        configFile.Load();
                    }
                    catch (Exception ex)
                    {
                        Microsoft.VisualBasic.Interaction.MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Exclamation, AppSettingshelpers.ProductName);
                        return null;
                    }
                }

                return configFile;
            }

            return null;
        }

        /// <summary>
        /// Merges one parsed file into the collections, section by section. Named objects marked as
        /// extensions merge into the loaded object of the same name, and other objects are added as
        /// copies. Any section can throw partway through, leaving the earlier sections of this file
        /// already merged.
        /// </summary>
        internal void AddChildItems(RootInfo rootInfo)
        {
            MessageInfos.AddRange(rootInfo.Messages);

            if (rootInfo.DataProviders != null)
            {
                foreach (var dataProvider in rootInfo.DataProviders)
                {
                    validateInsightObject(dataProvider);
                    DataProviderInfos.Add(dataProvider, true);
                }
            }

            MenuItemInfos.AddRange(rootInfo.MenuItems);

            if (rootInfo.Parameters != null)
            {
                foreach (var parameter in rootInfo.Parameters)
                {
                    // An extension parameter with no loaded base is added as a new parameter
                    // rather than rejected. Columns, queries, categories and control definitions
                    // below follow the same rule.
                    if (parameter.Extension && ParameterInfos.Contains(parameter.Name))
                    {
                        ParameterInfos[parameter.Name].MergeWith(parameter);
                    }
                    else
                    {
                        ParameterInfos.Add(new Parameter(parameter));
                    }
                }
            }

            // Deduplicate runs after every file, and a file may add a second parameter with an
            // existing name. Its exact effect is set by NamedConfigurationNodeCollection.
            ParameterInfos.Deduplicate();

            if (rootInfo.Columns != null)
            {
                foreach (var column in rootInfo.Columns)
                {
                    if (column.Extension && ColumnInfos.Contains(column.Name))
                    {
                        ColumnInfos[column.Name].MergeWith(column);
                    }
                    else
                    {
                        ColumnInfos.Add(new Column(column));
                    }
                }
            }

            ColumnInfos.Deduplicate();

            if (rootInfo.Queries != null)
            {
                foreach (var query in rootInfo.Queries)
                {
                    if (query.Extension && QueryInfos.Contains(query.Name))
                    {
                        QueryInfos[query.Name].MergeWith(query);
                    }
                    else
                    {
                        QueryInfos.Add(new Query(query, true));
                    }
                }
            }

            QueryInfos.Deduplicate();

            if (rootInfo.Categories != null)
            {
                foreach (var category in rootInfo.Categories)
                {
                    if (category.Extension && CategoryInfos.Contains(category.Name))
                    {
                        CategoryInfos[category.Name].MergeWith(category);
                    }
                    else
                    {
                        CategoryInfos.Add(new Category(category));
                    }
                }
            }

            CategoryInfos.Deduplicate();

            if (rootInfo.Substitutions != null)
            {
                foreach (var item in rootInfo.Substitutions)
                {
                    // Every substitution in the file is checked before any is added, so one
                    // substitution without text causes the whole set to be rejected.
                    if (string.IsNullOrEmpty(item.Text))
                    {
                        throw new InsightException("No text defined for substitution");
                    }
                }

                SubstitutionInfos.AddRange(rootInfo.Substitutions);
            }

            if (rootInfo.Functions != null)
            {
                foreach (var function in rootInfo.Functions)
                {
                    validateInsightObject(function);

                    var functionName = function.Name;
                    var inheritFunctionName = function.Inherits;

                    // With upper-case names enabled, lookups use upper-cased names: a function
                    // "total" inheriting "base" is looked up as "TOTAL" and "BASE". The clone
                    // still takes the unconverted function.Name.
                    if (Function.UpperCaseFunctionNames)
                    {
                        functionName = Microsoft.VisualBasic.Strings.UCase(functionName);
                        inheritFunctionName = Microsoft.VisualBasic.Strings.UCase(inheritFunctionName);
                    }

                    // Inheritance takes priority over Extension. The base is cloned, renamed and
                    // merged with the new definition, so the base itself is left unchanged.
                    if (FunctionInfos.Contains(inheritFunctionName))
                    {
                        var newFeature = (Function)FunctionInfos[inheritFunctionName].Clone();
                        newFeature.Name = function.Name;
                        newFeature.MergeWith(function);
                        FunctionInfos.Add(newFeature);
                    }
                    else if (!string.IsNullOrEmpty(inheritFunctionName))
                    {
                        throw new InsightException(string.Format("Function {0} has been set to inherit function {1}, but function {1} has not been loaded.", function.Name, inheritFunctionName));
                    }
                    else if (function.Extension)
                    {
                        if (FunctionInfos.Contains(functionName))
                        {
                            FunctionInfos[functionName].MergeWith(function);
                        }
                        else
                        {
                            throw new InsightException(string.Format("Function {0} has been set to extend, but the function to extend has not been loaded.", function.Name));
                        }
                    }
                    else
                    {
                        FunctionInfos.Add(new Function(function));
                    }
                }
            }

            if (rootInfo.Lists != null)
            {
                foreach (var list in rootInfo.Lists)
                {
                    validateInsightObject(list);

                    // Unlike a function extension, a list extension with no loaded base is
                    // silently ignored. Tables, drilldowns and visualisations below behave the
                    // same way.
                    if (list.Extension)
                    {
                        if (ListInfos.Contains(list.Name))
                        {
                            ListInfos[list.Name].MergeWith(list);
                        }
                    }
                    else
                    {
                        ListInfos.Add(new List(list));
                    }
                }
            }

            if (rootInfo.Tables != null)
            {
                foreach (var table in rootInfo.Tables)
                {
                    validateInsightObject(table);

                    if (table.Extension)
                    {
                        if (TableInfos.Contains(table.Name))
                        {
                            TableInfos[table.Name].MergeWith(table);
                        }
                    }
                    else
                    {
                        TableInfos.Add(new Table(table));
                    }
                }
            }

            if (rootInfo.Drilldowns != null)
            {
                // Drilldowns whose Visible is not true are skipped entirely, without validation,
                // so invisible ones can share names or lack them. Visualisations below are
                // filtered the same way.
                foreach (var drill in rootInfo.Drilldowns.Where(drill => drill.Visible.IsTrue()))
                {
                    validateInsightObject(drill);

                    if (drill.Extension)
                    {
                        if (DrilldownInfos.Contains(drill.Name))
                        {
                            DrilldownInfos[drill.Name].MergeWith(drill);
                        }
                    }
                    else
                    {
                        DrilldownInfos.Add(new DrillDown(drill));
                    }
                }
            }

            if (rootInfo.Visualisations != null)
            {
                foreach (var visualisation in rootInfo.Visualisations.Where(visualisation => visualisation.Visible.IsTrue()))
                {
                    validateInsightObject(visualisation);

                    if (visualisation.Extension)
                    {
                        if (VisualisationInfos.Contains(visualisation.Name))
                        {
                            VisualisationInfos[visualisation.Name].MergeWith(visualisation);
                        }
                    }
                    else
                    {
                        VisualisationInfos.Add(new Visualisation(visualisation));
                    }
                }
            }

            if (rootInfo.ControlDefinitions != null)
            {
                foreach (var controlDefinition in rootInfo.ControlDefinitions)
                {
                    if (controlDefinition.Extension && ControlDefinitionInfos.Contains(controlDefinition.Name))
                    {
                        ControlDefinitionInfos[controlDefinition.Name].MergeWith(controlDefinition);
                    }
                    else
                    {
                        ControlDefinitionInfos.Add(controlDefinition);
                    }
                }
            }

            ControlDefinitionInfos.Deduplicate();

            AddWorkbookUpgrades(rootInfo);

            if (rootInfo.DBModels != null)
            {
                foreach (var def in rootInfo.DBModels)
                {
                    validateInsightObject(def);

                    // Unlike list and table extensions, an extension data model with no loaded
                    // base throws.
                    if (def.Extension)
                    {
                        if (DBModels.Contains(def.Name))
                        {
                            DBModels[def.Name].MergeWith(def);
                        }
                        else
                        {
                            throw new InsightException(
                                string.Format("Unable to extend the DataModel {0} the model to extend has not been loaded.", def.Name));
                        }
                    }
                    else
                    {
                        DBModels.Add(new DBModel(def));
                    }
                }
            }

            // When the file has a password, connections, licences, file paths and features come
            // from its encrypted sections, decrypted with that password, and the unencrypted
            // sections are not read. SMTP settings are optional in both forms, and in unencrypted
            // form only one settings object is added.
            if (rootInfo.Password != null)
            {
                ConnectionInfos.AddRange(rootInfo.EncryptedConnections.GetData(rootInfo.Password.DecryptedPassword));
                LicenseInfos.AddRange(rootInfo.EncryptedLicenses.GetData(rootInfo.Password.DecryptedPassword));
                FilePathInfos.AddRange(rootInfo.EncryptedFilePaths.GetData(rootInfo.Password.DecryptedPassword));
                FeatureInfos.AddRange(rootInfo.EncryptedFeatures.GetData(rootInfo.Password.DecryptedPassword));

                if (rootInfo.EncryptedSMTPSettings != null)
                {
                    SMTPSettings.AddRange(rootInfo.EncryptedSMTPSettings.GetData(rootInfo.Password.DecryptedPassword));
                }
            }
            else
            {
                ConnectionInfos.AddRange(rootInfo.Connections);
                LicenseInfos.AddRange(rootInfo.Licenses);
                FilePathInfos.AddRange(rootInfo.FilePaths);
                FeatureInfos.AddRange(rootInfo.Features);

                if (rootInfo.SMTPSettings != null)
                {
                    SMTPSettings.Add(rootInfo.SMTPSettings);
                }
            }
        }

        public delegate void FileChangedEventHandler(object sender, EventArgs e);
    }
}
