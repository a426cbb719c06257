using System.Collections.Generic;

using P1Infrastructure.DataEvents;

using InSight.UiStatusBar;

namespace InSight.EventGroups
{
    /// <summary>
    /// Project state is held here. The status bar queue is a plain Queue rather than a DataEvent,
    /// so changing it raises nothing by itself.
    /// </summary>
    class ProjectEventGroup
    {
        public DataEvent<bool> IsFilesImported { get; set; }
        public DataEvent<string> SelectedThumbnailImageId { get; set; }

        /// <summary>
        /// Triggered when the StatusBarQueue is updated.
        /// DataEvent is discouraged for use with types that do not implement 
        /// structural equality (like Queue<>), so this event is defined as a 
        /// TriggerEvent which should be used for Trigger mode DataEvents. There
        /// are straightforward ways to make Queue<> implement structural equality
        /// by defining a custom IEqualityComparer.
        /// </summary>
        public TriggerEvent StatusBarQueueUpdated { get; internal set; } 
        /// <summary>
        /// After enqueueing or dequeuing a message, StatusBarQueueUpdated has to be fired.
        /// Otherwise listeners are never told the queue changed.
        /// </summary>
        public Queue<StatusMessage> StatusBarQueue { get; set; }

        public ProjectEventGroup()
        {
            IsFilesImported = new DataEvent<bool>(nameof(IsFilesImported), false);
            SelectedThumbnailImageId = new DataEvent<string>(nameof(SelectedThumbnailImageId), "");
            StatusBarQueueUpdated = new TriggerEvent(nameof(StatusBarQueueUpdated));
            StatusBarQueue = new Queue<StatusMessage>();
        }
    }
}
