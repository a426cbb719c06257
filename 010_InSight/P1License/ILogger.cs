namespace P1License;

/// <summary>Where the licence manager reports what it does.</summary>
public interface ILogger
{
    void LogError(Exception exception, string message, params object[] args);
    void LogError(string message, params object[] args);
    void LogInformation(string message, params object[] args);
    void LogDebug(string message, params object[] args);
    void LogWarning(string message, params object[] args);
    void LogDebug(Exception exception, string message, object[] args);
}
