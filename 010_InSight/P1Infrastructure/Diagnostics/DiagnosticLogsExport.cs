using System.IO.Compression;
using P1Infrastructure.Logging;

namespace P1Infrastructure.Diagnostics;

/// <summary>Packs the program's logs and settings, with any further folders or files, into one zip file for support.</summary>
public static class DiagnosticLogsExport
{
    /// <summary>
    /// Writes Diagnostics_yyyyMMdd_HHmmss.zip into <paramref name="destinationFolder"/> holding the
    /// log folder (as "Logs"), the config folder (as "Config") and each optional folder or file under
    /// its given name. Returns the zip's path, or null where it could not be written.
    /// </summary>
    public static string ExportLogs(string debugLogFolder, string configFolder, string destinationFolder, Dictionary<string, string> optionalFiles = null)
    {
        string zipPath = Path.Combine(destinationFolder, $"Diagnostics_{DateTime.Now:yyyyMMdd_HHmmss}.zip");
        try
        {
            using var zip = ZipFile.Open(zipPath, ZipArchiveMode.Create);
            Add(zip, "Logs", debugLogFolder);
            Add(zip, "Config", configFolder);
            foreach (var (name, path) in optionalFiles ?? [])
                Add(zip, name, path);
            Logger.LogInformation("Diagnostics written to {0}", zipPath);
            return zipPath;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            Logger.LogError(ex, "Diagnostics could not be written to {0}", zipPath);
            return null;
        }
    }

    private static void Add(ZipArchive zip, string name, string path)
    {
        if (File.Exists(path))
        {
            AddFile(zip, path, $"{name}/{Path.GetFileName(path)}");
            return;
        }
        if (!Directory.Exists(path))
            return;
        foreach (string file in Directory.EnumerateFiles(path, "*", SearchOption.AllDirectories))
            AddFile(zip, file, $"{name}/{Path.GetRelativePath(path, file).Replace('\\', '/')}");
    }

    private static void AddFile(ZipArchive zip, string file, string entryName)
    {
        // Opened shared, as the log file of the running program is still open for writing.
        using var source = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
        using var entry = zip.CreateEntry(entryName).Open();
        source.CopyTo(entry);
    }
}
