/*
 * View model for a test window that exercises both kinds of keyboard shortcut. A local B-key
 * shortcut is registered in the constructor and a global Ctrl+A shortcut when the view loads. The
 * global one is removed by name on deactivation, pairing it with the registration.
 */
using P1Infrastructure.Logging;
using P1WindowsFoundation;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace InSight.UiTestWindow
{
    class UiTestWindowViewModel : UiWindow
    {
        public TitleBarViewModel TitleBar { get; private set; }

        public UiTestWindowViewModel(IPreviewKeyboardHandler keyboardHandler) : base("TestWindow", "Test", keyboardHandler)
        {
            base.AddLocalShortcut("", Key.B, () => { Logger.LogDebug("You pressed B in the test window", "This is local"); }, "");
        }

        protected override void OnViewLoaded(object view)
        {
            // The title bar is built here, once the view exists. The explicit change notice is
            // needed because TitleBar's setter raises none, so bindings would not otherwise see
            // the new value.
            TitleBar = new TitleBarViewModel(this, () => { TryCloseAsync(); }, false);
           
            NotifyOfPropertyChange<TitleBarViewModel>(() => TitleBar);

            base.AddGlobalShortcut("GlobalTestWindow", Key.A, () => { Logger.LogDebug("You pressed Ctrl+A. It is global"); }, "This is global", ModifierKeys.Control);

            base.OnViewLoaded(view);
        }

        protected override Task OnDeactivateAsync(bool close, CancellationToken cancellationToken)
        {
            // Removed under the same key that OnViewLoaded registered.
            base.RemoveGlobalShortcut("GlobalTestWindow");
            return base.OnDeactivateAsync(close, cancellationToken);
        }
    }
}
