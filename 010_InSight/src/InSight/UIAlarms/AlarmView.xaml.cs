using System.Windows.Controls;

namespace InSight.UIAlarms;

/// <summary>
/// The alarm list shown in the alarm popup (the non-touch counterpart of Touch.AlarmView).
/// </summary>
public partial class AlarmView : UserControl
{
    public AlarmView()
    {
        InitializeComponent();
    }
}
