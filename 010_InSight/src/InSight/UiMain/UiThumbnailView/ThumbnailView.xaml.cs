/*
 * Code-behind for the thumbnail user control. The constructor only builds the control from its
 * XAML. Menus, drag and drop and image handling are supplied by the view model, which receives
 * this control through AttachView.
 */
using InSight.EventGroups;
using InSight.ImageFiles;
using InSight.Preview;
using InSight.Process;
using InSight.Project;
using InSight.UiMain.UiHelpView;
using InSight.UiImagesPanel;
using InSight.UiMain.UiHelpView;
using InSight.UiMain.UiProgressBar;
using InSight.UiMain.UiThumbnailView;
using InSight.UiStatusBar;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using System.Windows.Controls;
using P1Infrastructure.Localization;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;
using System.Windows.Controls;
using Caliburn.Micro;

namespace InSight.UiMain.UiThumbnailView
{
    /// <summary>
    /// Interaction logic for ThumbnailView.xaml
    /// </summary>
    public partial class ThumbnailView : UserControl
    {
        public ThumbnailView()
        {
            // Loads the XAML-defined layout; named elements of the control exist only after this
            // call.
            InitializeComponent();
        }
    }
}
