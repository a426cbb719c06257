using System.Windows.Controls;
using Caliburn.Micro;

namespace InSight.UiMain.UiProtoTypeView;

/// <summary>
/// Interaction logic for ProtoTypeView.xaml
/// </summary>
public partial class ProtoTypeView : UserControl
{
    public ProtoTypeView()
    {
        InitializeComponent();
    }
}
