/*
 * Help page content model that passes its title and local-key add and remove callbacks to the
 * window-contents base, with a null second argument, and exposes a shortcut list model for the
 * page to bind to.
 */
using System;
using System.Collections.Generic;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain.UiHelpView;

class HelpViewModel : MainWindowContents
{
    public ShortCutViewModel ShortCutView { get; }

    public HelpViewModel(string title, Action<string?, List<KeyList>?>? addLocalKeys, Action<string?>? removeLocalKeys,
        ShortCutViewModel shortCutViewModel) : base(title, null, addLocalKeys, removeLocalKeys)
    {
        this.ShortCutView = shortCutViewModel;
    }
}
