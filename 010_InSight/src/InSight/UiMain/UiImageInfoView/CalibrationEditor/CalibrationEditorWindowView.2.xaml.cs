/*
 * Code-behind that loads the calibration editor window's XAML layout.
 */
using System.Windows;

namespace InSight.UiMain.UiImageInfoView.CalibrationEditor;

public partial class CalibrationEditorWindowView
{
    public CalibrationEditorWindowView()
    {
        InitializeComponent();
    }
}
