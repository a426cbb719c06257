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

        public ScopedActivity(string message)
        {
            _id = StatusBar.Start(message);
        }

        public void Cancel()
        {
            StatusBar.Cancelled(_id);
        }

        public void Dispose()
        {
            StatusBar.Done(_id);
        }
    }
}
