using P1Infrastructure.DataEvents;

namespace InSight.EventGroups
{
    /// <summary>
    /// EventGroup for settings that are stored by camera serial number.
    /// The persistence is hardware-specific (e.g. camera serial number) and related
    /// settings bundled here allows easy migration.
    /// 
    /// Note:
    /// Use availability this group to Capture to project. Se alse 
    /// <see cref="ProjectEventGroup"/> for instance. 
    /// </summary>
    public class CameraSettingsEventGroup
    {
        /// <summary>
        /// Each instance holds the settings for one id and registers its own events with the given
        /// storage group.
        /// </summary>
        private readonly string _id;
        private readonly P1Infrastructure.DataEventStorage.DataEventStorage _storage;
        private readonly string _settingsGroup;

        public DataEvent<string> CaptureFolder { get; set; }
        public DataEvent<string> NiceName { get; set; }

        public CameraSettingsEventGroup(string id, P1Infrastructure.DataEventStorage.DataEventStorage storage, string settingsGroup)
        {
            _id = id;
            _storage = storage;
            _settingsGroup = settingsGroup;

            // The id becomes a prefix on each event name, for example "ABC:CaptureFolder". This
            // keeps settings for different cameras under distinct storage keys while they share
            // one settings group.
            var idPrefix = $"{id}:";
            CaptureFolder = new DataEvent<string>($"{idPrefix}{nameof(CaptureFolder)}", "");
            NiceName = new DataEvent<string>($"{idPrefix}{nameof(NiceName)}", "");

            // Registration happens in the constructor, so creating two groups with the same id
            // registers the same names twice with the storage.
            storage.RegisterDataEvent(CaptureFolder, CaptureFolder.Name, settingsGroup);
            storage.RegisterDataEvent(NiceName, NiceName.Name, settingsGroup);
        }

        public string Id => _id;
    }
}
