/*
 * Code-behind for the image information user control, whose constructor only loads the XAML layout
 * through InitializeComponent.
 */
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace InSight.UiMain.UiImageInfoView
{
    /// <summary>
    /// Interaction logic for ImageInfoView.xaml
    /// </summary>
    public partial class ImageInfoView : UserControl
    {
        public ImageInfoView()
        {
            InitializeComponent();
        }
    }
}
