/*
 * Code-behind for the image view, loading its XAML markup on construction.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiImageView;

public partial class ImageView
{
    public ImageView()
    {
        InitializeComponent();
    }
}
