/*
 * Window code-behind that only loads its XAML content; the dialog's behaviour is in
 * OutputFilePathDialogViewModel, which attaches to this view.
 */
using System.Windows;
using System.Windows.Interop;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;

namespace InSight.TokenPathBuildingService.Ui
{
    /// <summary>
    /// Interaction logic for OutputFilePathDialogView.xaml
    /// </summary>
    public partial class OutputFilePathDialogView : Window
    {
        public OutputFilePathDialogView()
        {
            InitializeComponent();
        }
    }
}
