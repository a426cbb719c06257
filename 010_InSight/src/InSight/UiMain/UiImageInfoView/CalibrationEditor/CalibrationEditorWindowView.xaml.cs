/*
 * Provides the code-behind for the calibration editor window, which only loads its XAML-defined
 * layout when constructed.
 */
using System.Windows;
using System.Windows.Controls;
using InSight.DynamicConfig;
using P1Infrastructure.UserSettings;

namespace InSight.UiMain.UiImageInfoView.CalibrationEditor
{
    /// <summary>
    /// Interaction logic for CalibrationEditorWindowView.xaml
    /// </summary>
    public partial class CalibrationEditorWindowView : Window
    {
        public CalibrationEditorWindowView()
        {
            InitializeComponent();            
        }
    }
}
