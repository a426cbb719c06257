// The rest of ConfigurationManager (Insight.Configuration.cs holds the first part): what 015 and
// the VB files call on it — Load, WatchFiles, Lists(), Tables() and the workbook upgrades.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Xml;
    using System.Xml.Serialization;

    /// <summary>An upgrade of workbooks made with older configurations (conversion of objects).</summary>
    public interface IWorkbookUpgrade : INamedConfigurationNode
    {
        IEnumerable<IConversionMap> ConversionMaps { get; }
        bool Enabled { get; }
        IEnumerable<IMessage> Messages { get; }
        IEnumerable<string> SupportedDataProviders { get; }
    }

    /// <summary>One conversion of a workbook upgrade: an object name From becomes To.</summary>
    public interface IConversionMap : INamedConfigurationNode
    {
        bool Enabled { get; }
        string From { get; }
        string To { get; }
        ConversionMapType Type { get; }
    }

    public sealed partial class ConfigurationManager
    {
        /// <summary>The upgrade definitions' serialised and runtime classes (VB, Insight.Configuration.VB).</summary>
        private const string WorkbookUpgradeInfoTypeName = "Fenmetia.Insight.Configuration.WorkbookUpgradeInfo, Insight.Configuration.VB";
        private const string WorkbookUpgradeTypeName = "Fenmetia.Insight.Configuration.WorkbookUpgrade, Insight.Configuration.VB";

        private readonly List<IWorkbookUpgrade> _workbookUpgrades = new List<IWorkbookUpgrade>();

        /// <summary>Loads every configuration file (as Reset does).</summary>
        public static void Load()
        {
            Reset();
        }

        public IList<IWorkbookUpgrade> WorkbookUpgrades
        {
            get { return _workbookUpgrades; }
        }

        /// <summary>The list of that name (null when there is none).</summary>
        public List Lists(string name)
        {
            return ListInfos[name];
        }

        /// <summary>The table of that name (null when there is none).</summary>
        public Table Tables(string name)
        {
            return TableInfos[name];
        }

        /// <summary>
        /// Starts (true) or stops (false) watching the loaded configuration folders and files;
        /// a change to one raises FileChanged.
        /// </summary>
        public static void WatchFiles(bool watch)
        {
            var manager = Instance;
            manager.Watchers.Dispose();
            if (!watch) return;
            foreach (var path in manager.LoadedFilePathStrings.Distinct(StringComparer.OrdinalIgnoreCase))
            {
                string folder = null;
                string filter = "*.*";
                if (Directory.Exists(path))
                {
                    folder = path;
                }
                else if (File.Exists(path))
                {
                    folder = Path.GetDirectoryName(path);
                    filter = Path.GetFileName(path);
                }
                if (string.IsNullOrEmpty(folder)) continue;
                var watcher = new FileSystemWatcher(folder, filter) { IncludeSubdirectories = false };
                watcher.Changed += WatcherChanged;
                watcher.Created += WatcherChanged;
                watcher.Deleted += WatcherChanged;
                watcher.Renamed += WatcherChanged;
                watcher.EnableRaisingEvents = true;
                manager.Watchers.Add(watcher);
            }
        }

        /// <summary>
        /// Reads the WorkbookUpgrade sections of a file into runtime upgrades (the classes are in
        /// the VB part of this library, found by name as the data providers' are).
        /// </summary>
        private void AddWorkbookUpgrades(RootInfo rootInfo)
        {
            if (rootInfo.WorkbookUpgradeElements == null || rootInfo.WorkbookUpgradeElements.Length == 0) return;
            var infoType = Type.GetType(WorkbookUpgradeInfoTypeName, false);
            var upgradeType = Type.GetType(WorkbookUpgradeTypeName, false);
            if (infoType == null || upgradeType == null) return;
            var serializer = new XmlSerializer(infoType, new XmlRootAttribute("WorkbookUpgrade"));
            foreach (var element in rootInfo.WorkbookUpgradeElements)
            {
                using (var reader = new XmlNodeReader(element))
                {
                    var info = serializer.Deserialize(reader);
                    _workbookUpgrades.Add((IWorkbookUpgrade)Activator.CreateInstance(upgradeType, info));
                }
            }
        }
    }
}
