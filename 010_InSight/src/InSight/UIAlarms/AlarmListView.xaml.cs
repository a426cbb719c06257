/*
 * Code-behind for a WPF user control that holds no logic of its own. Its constructor only builds
 * the control's visual tree from the XAML markup.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera.Alarms;
using P1Infrastructure.Logging;
using ListView = System.Windows.Controls.ListView;
using TextBox = System.Windows.Controls.TextBox;
using AlarmList = InSight.Camera.Alarms.AlarmList;
namespace InSight.UIAlarms
{
    /// <summary>
    /// Interaction logic for AlarmListView.xaml
    /// </summary>
    public partial class AlarmListView : UserControl
    {
        public AlarmListView()
        {
            InitializeComponent();
        }
    }
}
