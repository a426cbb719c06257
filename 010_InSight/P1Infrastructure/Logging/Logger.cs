using System.Globalization;
using System.Text;

namespace P1Infrastructure.Logging;

/// <summary>
/// The program's log: every message goes, with its time, level and thread, to the day's log file
/// in the log folder (the program's debug log folder, set at start by <see cref="Initialize"/>).
/// Messages with arguments are composite-format strings; messages without are written as given.
/// </summary>
public static class Logger
{
    private static readonly object _lock = new();
    private static string _logFolder;
    private static string _filePrefix = "Log";

    /// <summary>Folder the log files are written to.</summary>
    public static string LogFolder
    {
        get
        {
            lock (_lock)
                return _logFolder ??= Path.Combine(Path.GetTempPath(), "P1Logs");
        }
    }

    /// <summary>Directs the log into <paramref name="logFolder"/>, into files named <paramref name="filePrefix"/>_yyyyMMdd.log.</summary>
    public static void Initialize(string logFolder, string filePrefix = "Log")
    {
        lock (_lock)
        {
            _logFolder = logFolder;
            _filePrefix = filePrefix;
        }
    }

    /// <summary>The file the messages of today go to.</summary>
    public static string CurrentLogFile => Path.Combine(LogFolder, $"{_filePrefix}_{DateTime.Now:yyyyMMdd}.log");

    public static void LogDebug(string message, params object[] args) => Write("DEBUG", null, message, args);
    public static void LogDebug(Exception exception, string message, params object[] args) => Write("DEBUG", exception, message, args);
    public static void LogInformation(string message, params object[] args) => Write("INFO", null, message, args);
    public static void LogInformation(Exception exception, string message, params object[] args) => Write("INFO", exception, message, args);
    public static void LogWarning(string message, params object[] args) => Write("WARN", null, message, args);
    public static void LogWarning(Exception exception, string message, params object[] args) => Write("WARN", exception, message, args);
    public static void LogError(string message, params object[] args) => Write("ERROR", null, message, args);
    public static void LogError(Exception exception, string message, params object[] args) => Write("ERROR", exception, message, args);

    private static void Write(string level, Exception exception, string message, object[] args)
    {
        string text = message ?? string.Empty;
        if (args != null && args.Length > 0)
        {
            try { text = string.Format(CultureInfo.InvariantCulture, text, args); }
            catch (FormatException) { text = text + " " + string.Join(", ", args); }
        }

        var line = new StringBuilder()
            .Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
            .Append(" [").Append(level).Append("] [").Append(Environment.CurrentManagedThreadId).Append("] ")
            .Append(text);
        if (exception != null)
            line.AppendLine().Append(exception);

        lock (_lock)
        {
            try
            {
                Directory.CreateDirectory(LogFolder);
                File.AppendAllText(CurrentLogFile, line.AppendLine().ToString());
            }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
        }
    }
}
