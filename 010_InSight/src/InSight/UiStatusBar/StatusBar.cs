using System;
using System.Collections.Generic;

namespace InSight.UiStatusBar
{
    class StatusItem
    {
        public StatusItem(int id, string message, long start)
        {
            Id = id;
            Message = message;
            ElapsedMs = 0;
            StartMs = start;
            StopMs = 0;
        }

        public void Stop(long stop)
        {
            StopMs = stop;
            // Times are Unix milliseconds; starting at 1000 and stopping at 1250 gives ElapsedMs
            // 250.
            ElapsedMs = StopMs - StartMs;
        }

        #region Properties
        public string Message { get; }
        public int Id { get; }

        public long ElapsedMs { get; private set; }

        public long StartMs { get; private set; }
        public long StopMs { get; private set; }


        public string FormattedMessage => $"{Message} took {ElapsedMs} ms";
        #endregion
    }

    static class StatusBar
    {
        #region Definitions

        #region Fields

        /// <summary>
        /// Event start times are sent relative to this process-wide reference, so 0 means the
        /// moment the class was first used.
        /// </summary>
        static long _referenceTimeMs = DateTimeOffset.Now.ToUnixTimeMilliseconds();
        static int _id = 1;
        /// <summary>
        /// Entries are never removed, so every id stays in the list for the life of the process.
        /// The dictionary also serves as the lock for the id counter.
        /// </summary>
        static Dictionary<int, StatusItem> MessageList = new Dictionary<int, StatusItem>();
        public static long ReferenceTimeMs { get { return _referenceTimeMs; } }

        #endregion

        #region Delegates
        public static event Action<int, long, bool, string, int> OnStatusStart;
        public static event Action<int, long, string, long> OnStatusDone;
        #endregion
        #endregion

        /// <summary>
        /// Starts a new status bar event. Return an id, which is used to end the event
        /// A user facing message can be submitted safely, interfacing code should only show these
        /// Interval is a hint about how long the message should be displayed
        /// This method is used for longer running blocks of code by calling Done
        /// This adds a message to the MessageList
        /// </summary>
        /// <param name="message"></param>
        /// <param name="interval"></param>
        /// <returns>id for placing event in message list</returns>
        public static int Start(string message, int interval = 10)
        {
            // The timestamp is taken before the lock, so waiting for the lock does not count
            // toward the measured time.
            long now = DateTimeOffset.Now.ToUnixTimeMilliseconds();

            int retVal;
            lock (MessageList)
            {
                retVal = _id++;
                var status = new StatusItem(retVal, message, now);
                MessageList.Add(retVal, status);
            }

            // The event is raised outside the lock so handlers cannot block other threads starting
            // or completing items.
            OnStatusStart?.Invoke(retVal, now - _referenceTimeMs, false, message, interval);
            return retVal;
        }

        /// <summary>
        /// Starts and Stops a status bar event at its current location
        /// Return an id, which is used to end the event
        /// A user facing message can be submitted safely, interfacing code should only show these
        /// Seconds is a hint about how long the message should be displayed
        /// This method is used for short events
        /// This adds a message to the MessageList
        /// </summary>
        /// <param name="message"></param>
        /// <param name="seconds"></param>
        /// <returns>id for placing event in message list</returns>
        public static int Status(string message, int seconds = 10)
        {
            long now = DateTimeOffset.Now.ToUnixTimeMilliseconds();

            int retVal;
            lock (MessageList)
            {
                retVal = _id++;
                var status = new StatusItem(retVal, message, now);
                // Start and stop are the same instant, so the elapsed time is 0.
                status.Stop(now);
                MessageList.Add(retVal, status);
            }

            OnStatusStart?.Invoke(retVal, now - _referenceTimeMs, true, message, seconds);
            return retVal;
        }

        /// <summary>
        /// Call this for each started status item (Start or Status).  
        /// This takes and id and appends " cancelled" to the message
        /// You should always call Cancelled or Done for status items
        /// Which will post a message to the message list
        /// </summary>
        /// <param name="id"></param>
        public static void Cancelled(int id)
        {
            Completed(id, "cancelled");
        }

        /// <summary>
        /// Call this for each started status item (Start or Status).  
        /// This takes an id and simply posts a message to the message list
        /// </summary>
        /// <param name="id"></param>
        public static void Done(int id)
        {
            Completed(id, null);
        }

        /// <summary>
        /// Base method for Done and Cancelled.
        /// To make it easy to see if a status item has been completed this method
        /// submits a message for every known status item
        /// </summary>
        /// <param name="id"></param>
        /// <param name="statusMessage"></param>
        public static void Completed(int id, string? statusMessage = null)
        {
            // Unknown ids leave message null, so nothing is raised. A second completion of the
            // same id stops the item again and raises the event again.
            string? message = null;
            long durationMs = 0;
            long startMs = 0;

            lock (MessageList)
            {
                if (MessageList.ContainsKey(id))
                {
                    var item = MessageList[id];

                    long now = DateTimeOffset.Now.ToUnixTimeMilliseconds();
                    item.Stop(now);

                    // adhoc messages are not formatted because the right strings are no known
                    if (statusMessage != null)
                    {
                        message = item.Message + " " + statusMessage;
                    }
                    else
                    {
                        message = item.FormattedMessage;
                    }

                    durationMs = item.ElapsedMs;
                    startMs = item.StartMs;
                }
            }

            if (message != null)
            {
                // The start time is sent relative to the reference time, matching OnStatusStart,
                // so the view can pair the two.
                OnStatusDone?.Invoke(id, startMs - _referenceTimeMs, message, durationMs);
            }
        }

        /// <summary>
        /// Returns all status messages.
        /// This is used in the status bar updated callback prior to the callback being enabled
        /// </summary>
        /// <returns></returns>
        public static List<StatusItem> GetAllMessages()
        {
            List<StatusItem> list = new List<StatusItem>();
            lock (MessageList)
            {
                foreach (var item in MessageList)
                {
                    // Returns the live items rather than copies, so their stop times can still
                    // change after this returns.
                    list.Add(item.Value);
                }
            }
            return list;
        }
    }
}
