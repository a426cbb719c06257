/*
 * Code-behind for the touch variant of the alarm view. It carries no logic and only builds the
 * control from its XAML markup.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera.Alarms;
using P1Infrastructure.Logging;
using ListView = System.Windows.Controls.ListView;
using TextBox = System.Windows.Controls.TextBox;

namespace InSight.UIAlarms.Touch;

/// <summary>
/// Interaction logic for AlarmView.xaml
/// </summary>
public partial class AlarmView : UserControl
{
    public AlarmView()
    {
        InitializeComponent();
    }
}
