// Static helpers of Fenmetia.Insight.Configuration that the first commit's files call but did not
// hold: string and regex helpers, the registry and app.config readers, the string resources and
// the XML helper.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Resources;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Xml;
    using Microsoft.Win32;

    /// <summary>
    /// String helpers for ordinal comparison, reading call arguments out of text, wildcard matching
    /// and brace tokens.
    /// </summary>
    public static class StringHelper
    {
        public static StringComparison GetOrdinalComparison(this bool caseSensitive)
        {
            // Maps a case-sensitivity flag to an ordinal comparison, so
            // true.GetOrdinalComparison() gives Ordinal and false gives OrdinalIgnoreCase.
            return caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
        }

        public static StringComparer GetOrdinalComparer(this bool caseSensitive)
        {
            return caseSensitive ? StringComparer.Ordinal : StringComparer.OrdinalIgnoreCase;
        }

        /// <summary>English plural of a noun (List → Lists, Query → Queries, Function → Functions).</summary>
        public static string Pluralise(string word)
        {
            if (string.IsNullOrEmpty(word)) return word;
            // A final y after a consonant becomes "ies" (Query → Queries); after a vowel only "s"
            // is added (Key → Keys); a lone "y" skips this branch and becomes "ys".
            if (word.EndsWith("y", StringComparison.OrdinalIgnoreCase) && word.Length > 1 && "aeiou".IndexOf(char.ToLowerInvariant(word[word.Length - 2])) < 0)
                return word.Substring(0, word.Length - 1) + "ies";
            // Words ending in s, x, ch or sh take "es", so Box becomes Boxes and Class becomes
            // Classes.
            if (word.EndsWith("s", StringComparison.OrdinalIgnoreCase) || word.EndsWith("x", StringComparison.OrdinalIgnoreCase) ||
                word.EndsWith("ch", StringComparison.OrdinalIgnoreCase) || word.EndsWith("sh", StringComparison.OrdinalIgnoreCase))
                return word + "es";
            return word + "s";
        }

        /// <summary>Replaces every occurrence of oldValue, compared without case.</summary>
        public static string CaseInsensitiveReplace(string text, string oldValue, string newValue)
        {
            // An empty oldValue returns the text unchanged, since an empty pattern would match
            // between every pair of characters.
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(oldValue)) return text;
            // The old value is escaped so it matches literally, and "$" in the replacement is
            // doubled so it is not read as a group reference: replacing "a" with "$1" inserts the
            // text "$1" itself.
            return Regex.Replace(text, Regex.Escape(oldValue), (newValue ?? string.Empty).Replace("$", "$$"), RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Index of the bracket that closes the one opened before startIndex (depth 0 at startIndex),
        /// or -1. Brackets in quoted text count only with IncludeAllText.
        /// </summary>
        public static int GetClosingBracketIndex(string text, int startIndex, StringSearchOption option = StringSearchOption.IgnoreQuotedText)
        {
            if (text == null) return -1;
            int depth = 0;
            bool inQuotes = false;
            // A negative start index is read as 0.
            for (int i = Math.Max(startIndex, 0); i < text.Length; i++)
            {
                char c = text[i];
                // Each double quote toggles the quoted state; brackets inside quotes are skipped
                // unless IncludeAllText is given.
                if (c == '"' && option != StringSearchOption.IncludeAllText)
                {
                    inQuotes = !inQuotes;
                    continue;
                }
                if (inQuotes) continue;
                if (c == '(') depth++;
                else if (c == ')')
                {
                    // A closing bracket at depth 0 is the match: in "f(a(b)c)" read from index 2,
                    // the "(" at 3 raises depth to 1, the ")" at 5 lowers it back, and the ")" at
                    // 7 is returned.
                    if (depth == 0) return i;
                    depth--;
                }
            }
            // A bracket that is never closed gives -1.
            return -1;
        }

        /// <summary>
        /// The comma-separated arguments of a call, read from startIndex (just after its opening
        /// bracket) to its closing bracket, keyed by the index each one starts at. Commas inside
        /// nested brackets and quoted text do not split. With includePrefix, the text before the
        /// first argument's bracket is read as arguments too (startIndex is then where reading
        /// starts); with trim, the arguments are trimmed.
        /// </summary>
        public static SortedDictionary<int, string> GetParameterValues(string text, int startIndex, bool includePrefix = false, bool trim = false)
        {
            var result = new SortedDictionary<int, string>();
            // A start at or past the end of the text yields no arguments.
            if (text == null || startIndex > text.Length) return result;
            int depth = 0;
            bool inQuotes = false;
            int argStart = startIndex;
            int i = startIndex;
            for (; i < text.Length; i++)
            {
                char c = text[i];
                // Here quotes always toggle; there is no option to count brackets inside quoted
                // text.
                if (c == '"') { inQuotes = !inQuotes; continue; }
                if (inQuotes) continue;
                if (c == '(') depth++;
                else if (c == ')')
                {
                    // The closing bracket at depth 0 ends the call; without one, reading runs to
                    // the end of the text.
                    if (depth == 0) break;
                    depth--;
                }
                else if (c == ',' && depth == 0)
                {
                    // A top-level comma ends an argument, keyed by where it starts: "f(a, b)" read
                    // from 2 gives {2: "a", 4: " b"}, or "b" for the second with trim.
                    Add(result, text, argStart, i, trim);
                    argStart = i + 1;
                }
            }
            // The last argument is added when it has text, when an earlier comma made a list
            // ("f(a,)" adds an empty final argument), or, with includePrefix, when the call closes
            // at once: "f()" read from 2 gives no arguments without includePrefix and one empty
            // argument with it.
            if (i > argStart || result.Count > 0 || (i < text.Length && text[i] == ')' && includePrefix))
                Add(result, text, argStart, i, trim);
            return result;
        }

        private static void Add(SortedDictionary<int, string> result, string text, int start, int end, bool trim)
        {
            var value = text.Substring(start, end - start);
            // Keys are start indexes, so the sorted dictionary lists the arguments in text order.
            result[start] = trim ? value.Trim() : value;
        }

        public static bool ContainsWildcard(string value)
        {
            // The * and ? forms and SQL's % and _ all count, so a name with an underscore such as
            // ORDER_ID reports a wildcard.
            return value != null && (value.Contains("*") || value.Contains("?") || value.Contains("%") || value.Contains("_"));
        }

        /// <summary>SQL LIKE / wildcard match (* or % any text, ? or _ one character).</summary>
        public static bool IsLike(object value, object pattern, bool caseSensitive)
        {
            // Null or DBNull values and a null pattern never match.
            if (value == null || value is DBNull || pattern == null) return false;
            // Regex.Escape turns * and ? into \* and \?, which are swapped for .* and .; % and _
            // are not escaped, so they are replaced directly: "A%_1" becomes "^A.*.1$".
            var regex = "^" + Regex.Escape(pattern.ToString()).Replace(@"\*", ".*").Replace("%", ".*").Replace(@"\?", ".").Replace("_", ".") + "$";
            // Singleline lets "." match newlines too, so a pattern of * matches values that span
            // lines; the value is formatted with the current culture before matching.
            return Regex.IsMatch(Convert.ToString(value, CultureInfo.CurrentCulture), regex, caseSensitive ? RegexOptions.Singleline : RegexOptions.Singleline | RegexOptions.IgnoreCase);
        }

        /// <summary>The tokens {name} of a text, in order.</summary>
        public static ICollection<string> GetTokens(string text)
        {
            if (string.IsNullOrEmpty(text)) return new List<string>();
            // Only brace pairs with no braces inside them match: "{Server}/{Database}" gives
            // Server and Database, while "{}" gives nothing.
            return Regex.Matches(text, @"\{([^{}]+)\}").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
        }
    }

    public static class RegexHelper
    {
        /// <summary>A regular expression matching the wildcard pattern (* and ?) as a whole.</summary>
        public static string WildcardToRegex(string pattern)
        {
            // Unlike IsLike, % and _ stay literal here; a null pattern becomes "^$", which matches
            // only empty text.
            return "^" + Regex.Escape(pattern ?? string.Empty).Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
        }
    }

    public static class String_MatchesAny
    {
        /// <summary>
        /// Compiled expressions are kept by pattern text; nothing here ever removes an entry.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Regex> _cache = new ConcurrentDictionary<string, Regex>();

        /// <summary>The pattern as a compiled expression (case-insensitive), built once.</summary>
        public static Regex AsCompiledRegex(this string pattern)
        {
            // Every pattern is compiled case-insensitive and culture-invariant; under a race
            // GetOrAdd may build one twice, but only one instance is kept.
            return _cache.GetOrAdd(pattern, p => new Regex(p, RegexOptions.Compiled | RegexOptions.IgnoreCase | RegexOptions.CultureInvariant));
        }

        public static bool CompiledRegexMatch(this string text, string pattern)
        {
            // Null text is checked first and never matches, so the pattern is not looked up for
            // it; a null pattern with non-null text throws from the dictionary.
            return text != null && AsCompiledRegex(pattern).IsMatch(text);
        }

        public static bool MatchesAny(this string text, IEnumerable<string> patterns)
        {
            // A null or empty pattern list gives false.
            return patterns != null && patterns.Any(p => CompiledRegexMatch(text, p));
        }
    }

    /// <summary>
    /// The application's settings in the registry, under HKEY_CURRENT_USER (then
    /// HKEY_LOCAL_MACHINE) \Software\Fenmetia\Insight.
    /// </summary>
    public static class RegistryManager
    {
        public const string KeyPath = @"Software\Fenmetia\Insight";

        public static string GetValue(string name)
        {
            // The current user's value wins over the machine's; the first non-null value is
            // returned as invariant-culture text.
            foreach (var root in new[] { Registry.CurrentUser, Registry.LocalMachine })
            {
                try
                {
                    // A missing key reads as null rather than as an error, so the search moves on
                    // to the next hive.
                    using (var key = root.OpenSubKey(KeyPath))
                    {
                        var value = key == null ? null : key.GetValue(name);
                        if (value != null) return Convert.ToString(value, CultureInfo.InvariantCulture);
                    }
                }
                catch (Exception)
                {
                    // An unreadable hive counts as an unset value.
                }
            }
            return null;
        }

        public static void SetValue(string name, string value)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(KeyPath))
            {
                // Writes go only to the current user's hive; a null value deletes the entry, with
                // no error when it is absent.
                if (value == null) key.DeleteValue(name, false); else key.SetValue(name, value);
            }
        }

        private static string Path(string name)
        {
            // Environment variables in the value are expanded, so %APPDATA% becomes the user's
            // roaming folder; an unset value gives empty text, never null.
            return Environment.ExpandEnvironmentVariables(GetValue(name) ?? string.Empty);
        }

        public static string ProviderFile { get { return Path("ProviderFile"); } }
        public static string ConfigurationFile { get { return Path("ConfigurationFile"); } }
        public static string MenuFile { get { return Path("MenuFile"); } }
        public static string ConfigPath { get { return Path("ConfigPath"); } }
        public static string FeatureFile { get { return Path("FeatureFile"); } }
        public static string LicenseServicePath { get { return Path("LicenseServicePath"); } }

        public static string InstallPath
        {
            get
            {
                var value = Path("InstallPath");
                // An empty or unset install path falls back to the folder of the assembly that
                // holds this class.
                return string.IsNullOrEmpty(value) ? System.IO.Path.GetDirectoryName(typeof(RegistryManager).Assembly.Location) : value;
            }
        }

        public static string OverrideCulture { get { return GetValue("OverrideCulture"); } }

        public static bool IsOneWorld
        {
            get
            {
                bool result;
                var value = GetValue("IsOneWorld");
                // "true" or "false" in any case parse as booleans; otherwise only "1" counts as
                // true, so "0", "yes" or an unset value give false.
                if (bool.TryParse(value, out result)) return result;
                return value == "1";
            }
        }

        /// <summary>
        /// The UNC form of a path on a mapped network drive (the path itself where the drive is not
        /// mapped, or on systems without mapped drives).
        /// </summary>
        public static string ResolveMappedNetworkPath(string path)
        {
            // Only drive-letter paths such as X:\dir are looked at; UNC and relative paths are
            // returned unchanged.
            if (string.IsNullOrEmpty(path) || path.Length < 2 || path[1] != ':') return path;
            try
            {
                // Mapped drives are kept per user under Network\ followed by the drive letter,
                // with their target in RemotePath.
                using (var key = Registry.CurrentUser.OpenSubKey(@"Network\" + path[0]))
                {
                    var remote = key == null ? null : key.GetValue("RemotePath") as string;
                    // With X mapped to \\server\share\, X:\dir\file becomes
                    // \\server\share\dir\file: the trailing backslash is trimmed and the text
                    // after "X:" is appended.
                    return string.IsNullOrEmpty(remote) ? path : remote.TrimEnd('\\') + path.Substring(2);
                }
            }
            catch (Exception)
            {
                return path;
            }
        }
    }

    /// <summary>
    /// The strings of the embedded resources. A group names a resource file ("Menu",
    /// "Messages\General"...); a key missing from it gives the key itself.
    /// </summary>
    public static class ResourceHelper
    {
        /// <summary>
        /// Manifest resource names are this prefix, then the group with its separators turned into
        /// dots, then ".resources".
        /// </summary>
        private const string Prefix = "Fenmetia.Insight.Configuration.";
        /// <summary>
        /// Managers are cached by group, ignoring case; a null group is keyed as empty text, and a
        /// group with no resource caches null, so the search is not repeated.
        /// </summary>
        private static readonly ConcurrentDictionary<string, ResourceManager> _managers = new ConcurrentDictionary<string, ResourceManager>(StringComparer.OrdinalIgnoreCase);

        private static ResourceManager GetManager(string group)
        {
            return _managers.GetOrAdd(group ?? string.Empty, g =>
            {
                var assembly = typeof(ResourceHelper).Assembly;
                var names = assembly.GetManifestResourceNames();
                // Two names are tried: the full group path with dots, then its last segment, so
                // Messages\Connections tries Messages.Connections and then Connections.
                foreach (var candidate in new[] { g.Replace('\\', '.').Replace('/', '.'), g.Split('\\', '/').Last() })
                {
                    if (names.Contains(Prefix + candidate + ".resources", StringComparer.OrdinalIgnoreCase))
                    {
                        // The resource name is taken in its own case, and ".resources" is cut off
                        // because ResourceManager wants the base name.
                        var name = names.First(n => string.Equals(n, Prefix + candidate + ".resources", StringComparison.OrdinalIgnoreCase));
                        return new ResourceManager(name.Substring(0, name.Length - ".resources".Length), assembly) { IgnoreCase = true };
                    }
                }
                return null;
            });
        }

        public static string GetString(string group, string key)
        {
            var manager = GetManager(group);
            string value = null;
            if (manager != null && key != null)
            {
                // Strings are looked up for the current UI culture, falling back through parent
                // cultures to the neutral resources.
                value = manager.GetString(key, CultureInfo.CurrentUICulture);
            }
            // A missing group, key or string returns the key itself, so a message shows its key
            // rather than nothing; a null key gives null.
            return value ?? key;
        }

        /// <summary>Every string of a group by key.</summary>
        public static IDictionary<string, string> GetStrings(string group)
        {
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var manager = GetManager(group);
            if (manager == null) return result;
            // The invariant set is read, so only the neutral strings are listed, not the UI
            // culture's translations.
            var set = manager.GetResourceSet(CultureInfo.InvariantCulture, true, true);
            foreach (System.Collections.DictionaryEntry entry in set)
            {
                // Resources that are not strings are skipped.
                if (entry.Value is string) result[(string)entry.Key] = (string)entry.Value;
            }
            return result;
        }
    }

    /// <summary>
    /// The appSettings of the host's configuration file; when it cannot be read (no or a broken
    /// file) the settings are empty, so every setting keeps its default.
    /// </summary>
    public static class SafeConfigurationManager
    {
        public static NameValueCollection AppSettings
        {
            get
            {
                try
                {
                    // A null AppSettings is replaced by an empty collection as well, so callers
                    // need no null check.
                    return System.Configuration.ConfigurationManager.AppSettings ?? new NameValueCollection();
                }
                catch (System.Configuration.ConfigurationErrorsException)
                {
                    // Only configuration errors are caught; any other exception still reaches the
                    // caller.
                    return new NameValueCollection();
                }
            }
        }
    }

    /// <summary>Reads, checks and changes an XML text (configuration files, ribbon XML).</summary>
    public class XMLManager
    {
        private readonly XmlDocument _document = new XmlDocument();

        public XMLManager(string xmlText)
        {
            LastErrorMessage = string.Empty;
            try
            {
                // With no resolver, DTDs and external entities named in the text are not fetched.
                _document.XmlResolver = null;
                // Null text is parsed as empty and fails; parse errors are kept in
                // LastErrorMessage instead of thrown, leaving the document without a root.
                _document.LoadXml(xmlText ?? string.Empty);
            }
            catch (XmlException ex)
            {
                LastErrorMessage = ex.Message;
            }
        }

        public string LastErrorMessage { get; private set; }

        public string XMLText
        {
            get { return _document.OuterXml; }
        }

        /// <summary>True when the root element is marked Extension="true" (an extension file).</summary>
        public bool isExtension()
        {
            var root = _document.DocumentElement;
            if (root == null) return false;
            // The root, or any of its direct child elements, marked Extension "true" makes this an
            // extension file; deeper elements are not checked.
            if (IsTrue(root.GetAttribute("Extension"))) return true;
            foreach (XmlNode child in root.ChildNodes)
            {
                var element = child as XmlElement;
                if (element != null && IsTrue(element.GetAttribute("Extension"))) return true;
            }
            return false;
        }

        private static bool IsTrue(string value)
        {
            bool result;
            // Only text that parses as true counts; "1" or "yes" do not.
            return bool.TryParse(value, out result) && result;
        }

        /// <summary>
        /// Whether the text is a well-formed configuration document: it parsed, and its root
        /// deserialises as a RootInfo.
        /// </summary>
        public bool IsValid()
        {
            if (_document.DocumentElement == null)
            {
                // A parse error kept by the constructor keeps its message; only a document without
                // a root and without a stored error gets this one.
                if (string.IsNullOrEmpty(LastErrorMessage)) LastErrorMessage = "The document has no root element.";
                return false;
            }
            try
            {
                using (var reader = new XmlNodeReader(_document))
                {
                    new System.Xml.Serialization.XmlSerializer(typeof(RootInfo)).Deserialize(reader);
                }
                return true;
            }
            catch (InvalidOperationException ex)
            {
                // XmlSerializer wraps what went wrong in an InvalidOperationException with the
                // cause inside, so both messages are kept.
                LastErrorMessage = ex.InnerException != null ? ex.Message + " " + ex.InnerException.Message : ex.Message;
                return false;
            }
        }

        private IEnumerable<XmlElement> Elements(string elementName, string attributeName, string attributeValue)
        {
            // A null attribute name matches every element of that name; otherwise the attribute
            // must equal the value exactly, and a missing attribute reads as empty text.
            return _document.GetElementsByTagName(elementName).OfType<XmlElement>()
                .Where(e => attributeName == null || e.GetAttribute(attributeName) == attributeValue);
        }

        /// <summary>The values of an attribute on every element of that name that has it.</summary>
        public IEnumerable<string> GetElementAttributeValues(string elementName, string attributeName)
        {
            return _document.GetElementsByTagName(elementName).OfType<XmlElement>()
                .Where(e => e.HasAttribute(attributeName)).Select(e => e.GetAttribute(attributeName)).ToList();
        }

        public bool ContainsElement(string elementName, string attributeName, string attributeValue)
        {
            return Elements(elementName, attributeName, attributeValue).Any();
        }

        public void SetAttributeValue(string elementName, string idAttributeName, string idAttributeValue, string attributeName, string value)
        {
            foreach (var element in Elements(elementName, idAttributeName, idAttributeValue))
            {
                // Every matching element is changed, not only the first.
                element.SetAttribute(attributeName, value);
            }
        }

        /// <summary>
        /// Sets attributes of the children of the matching elements: controlStrings maps a
        /// child's id to its attributes' names and values.
        /// </summary>
        public void ReplaceChildAttributes(string elementName, string idAttributeName, string childIdAttributeName, string idAttributeValue, IDictionary<string, IDictionary<string, string>> controlStrings)
        {
            foreach (var element in Elements(elementName, idAttributeName, idAttributeValue))
            {
                // All descendants are visited, not only direct children; one whose id is not a key
                // is left alone, and a child without the id attribute is looked up under empty
                // text.
                foreach (var child in element.GetElementsByTagName("*").OfType<XmlElement>())
                {
                    IDictionary<string, string> attributes;
                    if (!controlStrings.TryGetValue(child.GetAttribute(childIdAttributeName), out attributes)) continue;
                    foreach (var entry in attributes)
                    {
                        child.SetAttribute(entry.Key, entry.Value);
                    }
                }
            }
        }
    }

    public partial class BiDirectionalDictionary<TFirst, TSecond>
    {
        private System.Collections.IEnumerator ICollection_GetEnumerator()
        {
            return this.firstToSecond.GetEnumerator();
        }
    }
}

namespace Fenmetia.Insight.Configuration.Properties1
{
    using System.Configuration;

    /// <summary>The library's user settings (user.config).</summary>
    public sealed class Settings : ApplicationSettingsBase
    {
        /// <summary>
        /// One shared instance, wrapped by Synchronized so that it can be used from several
        /// threads.
        /// </summary>
        private static readonly Settings _default = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return _default; }
        }

        /// <summary>
        /// Local and roaming user parameters are separate settings; only the second is marked to
        /// roam with the user's profile.
        /// </summary>
        [UserScopedSetting]
        public LocalUserParameterCollection LocalUserParameters
        {
            get { return (LocalUserParameterCollection)this["LocalUserParameters"]; }
            set { this["LocalUserParameters"] = value; }
        }

        [UserScopedSetting]
        [SettingsManageability(SettingsManageability.Roaming)]
        public LocalUserParameterCollection LocalUserParametersRoaming
        {
            get { return (LocalUserParameterCollection)this["LocalUserParametersRoaming"]; }
            set { this["LocalUserParametersRoaming"] = value; }
        }

        /// <summary>
        /// With no stored value, this flag and its roaming twin both read true.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("True")]
        public bool UpgradeUserSettings
        {
            get { return (bool)this["UpgradeUserSettings"]; }
            set { this["UpgradeUserSettings"] = value; }
        }

        [UserScopedSetting]
        [SettingsManageability(SettingsManageability.Roaming)]
        [DefaultSettingValue("True")]
        public bool UpgradeUserSettingsRoaming
        {
            get { return (bool)this["UpgradeUserSettingsRoaming"]; }
            set { this["UpgradeUserSettingsRoaming"] = value; }
        }
    }
}
