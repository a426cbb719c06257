/*
 * Builds the bindable shortcut help list shown on the help page. GetShortcutList merges three
 * sources into one table keyed by headline, dropping repeated entries: global keys from a keyboard
 * handler, the current local key table and a list of further local tables. It then turns each
 * entry into a display row with a formatted shortcut string. The result replaces LinkText as a new
 * collection, so a property-change notification tells bindings about the swap. Help and HelpItem
 * are the row and group types the view renders.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Caliburn.Micro;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain.UiHelpView
{
    class ShortCutViewModel : PropertyChangedBase
    {
        /// <summary>
        /// Grouped help rows the view binds to; GetShortcutList replaces the whole collection
        /// rather than editing it in place.
        /// </summary>
        public ObservableCollection<HelpItem> LinkText { get; private set; } = new ObservableCollection<HelpItem>();

        /// <summary>
        /// allLocal is iterated without a null check, so callers must pass a list, possibly empty;
        /// keyboardHandler and localKeyList may be null.
        /// </summary>
        public void GetShortcutList(IPreviewKeyboardHandler keyboardHandler, Dictionary<string, List<KeyList>> localKeyList, List<Dictionary<string, List<KeyList>>> allLocal)
        {
            KeyboardUtils keyboardUtils = new KeyboardUtils();
            Dictionary<string, List<KeyList>> totalKeys = new Dictionary<string, List<KeyList>>();
            // A null handler skips global keys entirely; globals are merged first, so under a
            // shared headline they come before local entries.
            Dictionary<string, List<KeyList>> globalKeys = keyboardHandler?.GetGlobalKeys();
            if (globalKeys != null)
            {
                foreach (KeyValuePair<string, List<KeyList>> kvp in globalKeys)
                {
                    CombineShortcuts(kvp);
                }
            }
            if (localKeyList != null)
            {
                foreach (KeyValuePair<string, List<KeyList>> kvp in localKeyList)
                {
                    CombineShortcuts(kvp);
                }
            }
            foreach (var dictionary in allLocal)
            {
                foreach (KeyValuePair<string, List<KeyList>> kvp in dictionary)
                {
                    CombineShortcuts(kvp);
                }
            }

            // A fresh collection is built on each call, so earlier results are discarded; each
            // headline becomes one HelpItem whose rows carry the help text, the formatted key
            // combination and the global flag.
            LinkText = new ObservableCollection<HelpItem>();
            foreach (KeyValuePair<string, List<KeyList>> kvp in totalKeys)
            {
                ObservableCollection<Help> help = new ObservableCollection<Help>();
                foreach (var item in kvp.Value)
                {
                    string str = keyboardUtils.ConvertKeysToString(item.Key, item.ModifierKeys);
                    help.Add(new Help
                    {
                        Text = item.HelpText,
                        Shortcut = str,
                        IsGlobal = item.IsGlobal,
                    });
                }
                LinkText.Add(new HelpItem { Headline = kvp.Key, LinkText = help });
            }
            // Needed because LinkText now refers to a new collection instance; without it the view
            // would keep showing the old one.
            NotifyOfPropertyChange(() => LinkText);

            // Appends an entry's keys under its headline, creating the headline the first time it
            // is seen, and skips any key that KeyList.Equals matches to one already stored. For
            // example, File [Ctrl+S] from globals plus File [Ctrl+S, Ctrl+O] locally gives File
            // [Ctrl+S, Ctrl+O] when the two Ctrl+S entries compare equal.
            void CombineShortcuts(KeyValuePair<string, List<KeyList>> item)
            {
                if (!totalKeys.TryGetValue(item.Key, out List<KeyList> helpData))
                {
                    helpData = new List<KeyList>();
                    totalKeys.Add(item.Key, helpData);
                }
                foreach (KeyList key in item.Value)
                {
                    if (!helpData.Any(p => p.Equals(key)))
                        helpData.Add(key);
                }
            }
        }

        /// <summary>
        /// One display row: help text, the shortcut rendered as text, and whether the key is
        /// global.
        /// </summary>
        public class Help : PropertyChangedBase
        {
            public string Text { get; set; }
            public string Shortcut { get; set; }
            public bool IsGlobal { get; set; }
        }

        public class HelpItem : PropertyChangedBase
        {
            public string Headline { get; set; }
            public ObservableCollection<Help> LinkText { get; set; }
        }
    }
}
