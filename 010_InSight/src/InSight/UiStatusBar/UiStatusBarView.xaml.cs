/*
 * Code-behind for the status window. The constructor only builds it from XAML; its view model
 * subscribes to SourceInitialized and reads the named MessageListBox.
 */
using InSight.EventGroups;
using P1WindowsFoundation;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.Window;
using System.Windows;
using System.Windows.Interop;

namespace InSight.UiStatusBar
{
    /// <summary>
    /// Interaction logic for UiStatusBarView.xaml
    /// </summary>
    public partial class UiStatusBarView : Window
    {

        public UiStatusBarView()
        {
            InitializeComponent();
        }
    }
}
