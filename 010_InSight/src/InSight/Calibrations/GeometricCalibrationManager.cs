/*
 * Loads and saves a keyed set of geometric calibrations in a two-line text file: the first line is
 * a JSON format version and the second is a JSON dictionary of calibrations. ReadFromFile replaces
 * CalibrationList with the file's contents, and WriteToFile writes the current dictionary back.
 * Failures are reported through the logger or a popup message box and are not thrown to the
 * caller.
 */
using System.IO;
using System.Text;
using System.Text.Json;
using InSight.Definitions;
using P1Infrastructure.Logging;
using P1WindowsFoundation;

namespace InSight.Calibrations;

internal class GeometricCalibrationManager
{
    private const int _formatVersion = 1;
    private readonly string _calibrationFile;
    /// <summary>
    /// This is a public field, and ReadFromFile assigns a new dictionary to it. Callers holding the
    /// old reference therefore do not see entries loaded afterwards.
    /// </summary>
    public Dictionary<string, GeometricCalibration> CalibrationList = new();

    public GeometricCalibrationManager(string calibrationFile)
    {
        _calibrationFile = calibrationFile;
    }

    public void ReadFromFile(System.Windows.Window? window = null)
    {
        try
        {
            // Clearing first means that a missing, malformed or wrong-version file, or one that
            // fails to parse, leaves the list empty instead of keeping earlier entries.
            CalibrationList.Clear();
            if (File.Exists(_calibrationFile))
            {
                var lines = File.ReadLines(_calibrationFile).ToList();
                // WriteToFile ends each of its two lines with a newline, which ReadLines reads
                // back as exactly two lines. Any other line count is refused with only a log
                // warning.
                if (lines.Count != 2)
                {
                    Logger.LogWarning("Calibration file " + _calibrationFile + " cannot be parsed");
                    return;
                }

                // The version is parsed before the calibrations, so a file in a different format
                // is rejected before its second line is read.
                var formatVersion = JsonSerializer.Deserialize<int>(lines[0]);
                if (formatVersion == _formatVersion)
                {
                    CalibrationList = JsonSerializer.Deserialize<Dictionary<string, GeometricCalibration>>(lines[1])!;
                }
                else
                {
                    Logger.LogWarning("Calibration file " + _calibrationFile + " has wrong version");
                    UiMessageBox.PopupMessage.Show(MessageNumber.Calibrations, "Calibration",
                        $"Calibration file has wrong version, version {formatVersion}.\nNo calibrations available.",
                        window);
                }
            }
        }
        catch (Exception e)
        {
            Logger.LogWarning("Unable to read calibration data: " + e.Message);
        }
    }

    /// <summary>
    /// saveOnClose selects quiet logging over a popup, for both the success path and the failure
    /// path.
    /// </summary>
    public void WriteToFile(bool saveOnClose = false, System.Windows.Window? window = null)
    {
        try
        {
            var sb = new StringBuilder();
            sb.AppendLine(JsonSerializer.Serialize(_formatVersion));
            sb.AppendLine(JsonSerializer.Serialize(CalibrationList));
            // WriteAllText replaces the whole file, so entries removed from the dictionary
            // disappear from disk.
            File.WriteAllText(_calibrationFile, sb.ToString());
            if (saveOnClose)
            {
                Logger.LogInformation("Calibration successfully saved");
            }
            else
            {
                UiMessageBox.PopupMessage.Show(MessageNumber.Calibrations, "Calibration",
                    "Calibration successfully saved",
                    window);
            }
        }
        catch (Exception e)
        {
            if (saveOnClose)
            {
                Logger.LogWarning("Unable to save calibration file " + _calibrationFile + ": " + e.Message);
            }
            else
            {
                UiMessageBox.PopupMessage.Show(MessageNumber.Calibrations, "Calibration",
                    "Failed to save calibration data in file " + _calibrationFile, window);
            }
        }
    }
}
