using System;

namespace InSight.UiStatusBar
{
    /// <summary>
    /// Simple class to be put in a using statement for logging purposes
    /// The logging should be transparent to non-dev users
    /// </summary>
    class ScopedActivity : IDisposable
    {
        int _id;
        bool _cancelled;

        public ScopedActivity(string message)
        {
            _id = StatusBar.Start(message);
        }

        public void Cancel()
        {
            _cancelled = true;
            StatusBar.Cancelled(_id);
        }

        public void Dispose()
        {
            if (!_cancelled)
                StatusBar.Done(_id);
        }
    }
}
