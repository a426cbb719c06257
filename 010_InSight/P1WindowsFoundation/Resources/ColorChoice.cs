// The choice the accessibility colour converter makes, without WPF types so a plain net10.0
// project can compile and test this file.
namespace P1WindowsFoundation.Resources;

public static class ColorChoice
{
    /// <summary>
    /// Picks one of two colours written as "whenTrue|whenFalse" (e.g. "#FF6F6F6F|#FF493414") by a
    /// flag; a parameter without '|' is used for both; null when there is no parameter.
    /// </summary>
    public static string Pick(bool flag, string parameter)
    {
        if (string.IsNullOrWhiteSpace(parameter))
            return null;
        var parts = parameter.Split('|');
        if (parts.Length < 2)
            return parts[0].Trim();
        return (flag ? parts[0] : parts[1]).Trim();
    }
}
