using System;
using System.Runtime.InteropServices;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Identifies one user session on one machine, captured once at construction so later renames
    /// or session changes do not alter it.
    /// </summary>
    public class LicenseSessionInfo
    {
        /// <summary>
        /// obtains session ID of the console session
        /// </summary>
        [DllImport("Kernel32.dll", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private static extern int WTSGetActiveConsoleSessionId();

        /// <summary>Kernel32's console session; where it cannot be had (Mono), this process's session.</summary>
        private static int ActiveConsoleSessionId()
        {
            try
            {
                return WTSGetActiveConsoleSessionId();
            }
            catch (Exception ex) when (ex is EntryPointNotFoundException || ex is DllNotFoundException)
            {
                return System.Diagnostics.Process.GetCurrentProcess().SessionId;
            }
        }

        private readonly Connection _connection;
        private readonly string _appVersion;
        private readonly string _machineName;
        private readonly int _sessionId;

        public LicenseSessionInfo(Connection connection, string appVersion)
        {

            _machineName = Environment.MachineName;
            // The active console session ID, not necessarily the session this process runs in;
            // values can repeat across machines, which is why the machine name is combined with
            // it.
            _sessionId = ActiveConsoleSessionId();
            _connection = connection;
            _appVersion = appVersion;
        }

        public Connection Connection
        {
            get
            {
                return _connection;
            }
        }

        public string AppVersion
        {
            get
            {
                return _appVersion;
            }
        }

        /// <summary>
        /// Name of the computer from which connection is being made.
        /// </summary>
        public string MachineName
        {
            get { return _machineName; }
        }

        public int SessionId
        {
            get
            {
                return _sessionId;
            }
        }

        /// <summary>
        /// This ID combined with the username is guaranteed to be unique in the license server registry, 
        /// provided machine name is always truly unique in the domain and the computer itself is never 
        /// renamed in such a way that the new name is the same as a different computer's name.  This will 
        /// uniquely identify each user within the same domain.
        /// </summary>
        public string UniqueId
        {
            get
            {
                // Example: user "jdoe" on machine "PC42" in session 1 gives "jdoe_PC42_1".
                // Connection must be non-null or this throws.
                return _connection.UserName + "_" + _machineName + "_" + _sessionId;
            }
        }


    }
}
