/*
 * Code-behind for the camera edit dialog; it only loads the XAML markup on construction.
 */
using System.Windows.Controls;


namespace InSight.UiMain.UiCamera.Dialogs;
public partial class EditCameraProxyView
{
    public EditCameraProxyView() => InitializeComponent();
}
