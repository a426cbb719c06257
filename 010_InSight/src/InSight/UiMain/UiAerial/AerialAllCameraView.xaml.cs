/*
 * Code-behind whose only work is loading the view's XAML markup when an instance is constructed.
 */
namespace InSight.UiMain.UiAerial;
public partial class AerialAllCameraView
{
    public AerialAllCameraView() => InitializeComponent();
}
