using Fenmetia.Insight.Interfaces.Excel;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Shared spreadsheet application instances for the whole process; this class never creates or
    /// disposes them.
    /// </summary>
    public class ExcelProviders
    {
        private static IApplication _threadSafeApplication;
        private static IApplication _application;
        private static IApplication _spreadsheetGearApplication;

        // these are not assigned here because they look like
        // resource leaks as there's no natural call of Dispose on a static property
        // as static classes either never get disposed or are cleaned up by the CLR
        // path of least resistance here is to assign the applications in calling classes
        // where the property assignment is going to be naturally disposed of already

        private static object xlLock = new object();
        
        /// <summary>
        /// Reads without taking the lock, so the answer can be outdated by the time the caller acts
        /// on it.
        /// </summary>
        public static bool HasThreadSafeApplication => ThreadSafeApplication != null;

        public static IApplication ThreadSafeApplication {
            // Getters do not lock; only assignments are serialized through xlLock.
            get => _threadSafeApplication;
            set {
                lock (xlLock)
                {
                    _threadSafeApplication = value;
                }
            }
        }

        public static IApplication Application {
            get => _application;
            set {
                lock (xlLock) {
                    _application = value;
                }
            }
        }

        public static IApplication SpreadsheetGearApplication {
            get => _spreadsheetGearApplication;
            set {
                lock(xlLock)
                {
                    _spreadsheetGearApplication = value;
                }
            }
        }

    }
}
