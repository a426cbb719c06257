using System.Windows.Controls;
using System.Windows.Data;
using Caliburn.Micro;

namespace P1WindowsFoundation.UiCommon;

/// <summary>The window Caliburn finds for a <see cref="UiWindowViewModel"/>: its title bar over its content.</summary>
public class UiWindowView : System.Windows.Window
{
    public UiWindowView()
    {
        WindowStyle = WindowStyle.None;
        ResizeMode = ResizeMode.CanResizeWithGrip;
        SizeToContent = SizeToContent.WidthAndHeight;
        WindowStartupLocation = WindowStartupLocation.CenterOwner;
        SetResourceReference(StyleProperty, "P1WindowStyle");

        var panel = new DockPanel();
        var titleBar = new ContentControl();
        BindingOperations.SetBinding(titleBar, View.ModelProperty, new Binding(nameof(UiWindowViewModel.TitleBar)));
        DockPanel.SetDock(titleBar, Dock.Top);
        panel.Children.Add(titleBar);
        var content = new ContentControl();
        BindingOperations.SetBinding(content, View.ModelProperty, new Binding(nameof(UiWindowViewModel.Content)));
        panel.Children.Add(content);
        Content = panel;
    }
}
