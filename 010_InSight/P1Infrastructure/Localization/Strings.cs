using System.Collections.Concurrent;
using System.Reflection;
using System.Resources;

namespace P1Infrastructure.Localization;

/// <summary>
/// Looks up the program's display strings. A string is found in the program's Strings resources
/// under the key "group: text" (e.g. "Generic: Add Images"); where there is none, the text itself is
/// shown and the key is remembered in <see cref="MissingKeys"/>.
/// </summary>
public static class Strings
{
    private static ResourceManager _resourceManager;
    private static bool _searched;
    private static readonly ConcurrentDictionary<string, byte> _missingKeys = new();

    /// <summary>
    /// The resources the strings come from. Unless set, they are the entry assembly's
    /// "*.Resources.Strings" resources.
    /// </summary>
    public static ResourceManager ResourceManager
    {
        get
        {
            if (_resourceManager == null && !_searched)
            {
                _searched = true;
                _resourceManager = FindStrings(Assembly.GetEntryAssembly());
            }
            return _resourceManager;
        }
        set
        {
            _resourceManager = value;
            _searched = true;
        }
    }

    /// <summary>Keys looked up that the resources do not hold, sorted.</summary>
    public static IEnumerable<string> MissingKeys => _missingKeys.Keys.OrderBy(k => k, StringComparer.Ordinal).ToList();

    public static string Lookup(string group, string text)
    {
        string key = string.IsNullOrEmpty(group) ? text : $"{group}: {text}";
        string found = null;
        try
        {
            found = ResourceManager?.GetString(key);
        }
        catch (MissingManifestResourceException) { }

        if (found != null)
            return found;

        _missingKeys.TryAdd(key, 0);
        return text;
    }

    private static ResourceManager FindStrings(Assembly assembly)
    {
        const string suffix = ".Resources.Strings.resources";
        string name = assembly?.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith(suffix, StringComparison.Ordinal));
        return name == null ? null : new ResourceManager(name[..^".resources".Length], assembly);
    }
}
