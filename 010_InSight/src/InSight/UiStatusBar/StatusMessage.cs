namespace InSight.UiStatusBar
{
    public class StatusMessage
    {
        /// <summary>
        /// Id 0 means the message is never paired with a later completion.
        /// </summary>
        public StatusMessage()
        {
            Id = 0;
            MessageText = "";
        }

        /// <summary>
        /// Id = 0 means there is no pairing of start/done messages
        /// </summary>
        /// <param name="id">Pairing id to start and done entries</param>
        /// <param name="message"></param>
        public StatusMessage(int id, long startMs, string message, bool isComplete = true, long duration = 0)
        {
            Id = id;
            MessageText = message;
            IsComplete = isComplete;
            DurationMs = duration;
            StartMs = startMs;
        }

        public string MessageText { get; set; }

        public int Id { get; set; }
        public bool IsComplete { get; set; }
        public long StartMs { get; set; }
        public long DurationMs { get; set; }
    }
}
