/*
 * Wraps one screen of the main window: a title, an optional menu and a list of view-local keyboard
 * shortcuts handed to the host through the two callbacks given at construction. Setting IsVisible
 * drives everything. Becoming visible shows the menu and registers its keys and the view's keys
 * under the title. Becoming hidden hides the menu and removes every key under that title.
 * Subclasses react through OnVisible and OnInvisible.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.Window;

namespace InSight.UiMain
{
    class MainWindowContents : Screen
    {
        public bool PutOnViewStack { get; set; } = true;
        public bool IsInfoBarVisible { get; set; } = true;
        public List<KeyList> ViewKeyList { get; set; } = new();
        public Action<string, List<KeyList>> AddLocalKeys;
        public Action<string> RemoveLocalKeys;
        private string _title;
        private bool _isVisible;
        private Menu _menu;

        public MainWindowContents(string title, Menu menu, Action<string, List<KeyList>> localKeys, Action<string> removeLocalKeys)
        {
            _title = title;
            _menu = menu;
            AddLocalKeys = localKeys;
            RemoveLocalKeys = removeLocalKeys;
        }

        protected virtual void OnVisible() { }
        protected virtual void OnInvisible() { }

        public string GetShortcutText(Key key, ModifierKeys modifierKeys)
        {
            return new KeyboardUtils().ConvertKeysToString(key, modifierKeys);
        }

        /// <summary>
        /// Builds a non-global shortcut with localized help text; a shortcut already in the list
        /// (by Equals) is ignored, so adding the same values twice registers it once.
        /// </summary>
        public void AddLocalViewKeys(Key key, Action action, string helpText, ModifierKeys modifierKeys = ModifierKeys.None)
        {
            KeyList keyList = new KeyList
            {
                Key = key,
                HelpText = Strings.Lookup("Shortcut.HelpText", helpText),
                Action = action,
                ModifierKeys = modifierKeys,
                IsGlobal = false
            };

            if (!ViewKeyList.Any(k => k.Equals(keyList)))
            {
                ViewKeyList.Add(keyList);

                // While visible, the whole list is pushed again so the new key takes effect at
                // once; while hidden, it waits for the next IsVisible change.
                if (IsVisible)
                {
                    AddLocalKeys(Title, ViewKeyList);
                }
            }
        }

        /// <summary>
        /// A null model does nothing; an inactive model is shown through the window manager without
        /// awaiting it, while an active one has its existing window brought forward and restored if
        /// minimized.
        /// </summary>
        public void OpenWindowWithModel(UiWindow viewModel, IWindowManager windowManager)
        {
            if (viewModel == null)
            {
                return;
            }

            Window win = null;

            if (viewModel.IsActive == false)
            {
                windowManager.ShowWindowAsync(viewModel);
            }
            else
            {
                win = viewModel.GetView() as Window;
                if (win != null)
                {
                    win.Activate();
                    if (win.WindowState == WindowState.Minimized)
                    {
                        win.WindowState = WindowState.Normal;
                    }
                }
            }
        }

        public string Title => _title;

        public Menu Menu
        {
            get { return _menu; }
            set
            {
                // Assigning a menu hides it until this screen becomes visible; the constructor
                // stores its menu directly and skips this.
                _menu = value;
                if (_menu != null)
                {
                    _menu.IsVisible = false;
                }
            }
        }

        public bool IsVisible
        {
            get { return _isVisible; }
            set
            {
                // Set returns false when the value is unchanged, so repeated assignments do not
                // register or remove keys again.
                if (Set(ref _isVisible, value))
                {
                    if (_isVisible)
                    {
                        if (_menu != null)
                        {
                            _menu.IsVisible = true;
                            // The menu's dynamic keys are grouped per entry; SelectMany flattens
                            // them into one list registered under this title.
                            AddLocalKeys(Title, _menu.DynamicMenuKeys.SelectMany(k => k.Value).ToList());
                        }
                        AddLocalKeys(Title, ViewKeyList);
                        OnVisible();
                    }
                    else
                    {
                        if (_menu != null)
                        {
                            _menu.IsVisible = false;
                        }
                        RemoveLocalKeys(Title);
                        OnInvisible();
                    }
                }
            }
        }
    }
}
