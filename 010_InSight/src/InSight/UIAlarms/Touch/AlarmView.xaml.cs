using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using static InSight.SupportLibraries.UtilityTypes;
using static InSight.SupportLibraries.UtilityTypes.Unit;
using Caliburn.Micro;
using InSight.Camera.Alarms;
using P1Infrastructure.Logging;
using P1Infrastructure.Pubsub;
using P1WindowsFoundation.Converters;
using ListView = System.Windows.Controls.ListView;
using TextBox = System.Windows.Controls.TextBox;

namespace InSight.UIAlarms.Touch;

/// <summary>
/// Interaction logic for AlarmView.xaml
/// </summary>
public partial class AlarmView : UserControl
{
    /// <summary>
    /// Touch variant of the alarm view; its code-behind stays empty and content comes from binding.
    /// </summary>
    public AlarmView()
    {
        InitializeComponent();
    }
}
