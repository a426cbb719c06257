using System.Windows;
using System.Windows.Controls;

namespace InSight.UiImagesPanel;

/// <summary>
/// Interaction logic for ImagesPanelView.xaml
/// </summary>
public partial class ImagesPanelView : UserControl
{
    /// <summary>
    /// Holds only the list declared in the XAML; this class adds no code of its own.
    /// </summary>
    public ImagesPanelView()
    {
        InitializeComponent();
    }
}
