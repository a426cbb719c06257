/*
 * Exposes one alarm list's active alarms and a localized "Clear Alarms" label for binding.
 * AlarmList reads the wrapped list on each access and yields null when no list is held.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera.Alarms;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;

namespace InSight.UIAlarms;

internal class AlarmListViewModel : PropertyChangedBase
{
    private AlarmList _alarms;

    public AlarmListViewModel(AlarmList alarms)
    {
        _alarms = alarms;
    }

    public List<Alarm>? AlarmList => _alarms?.ActiveAlarms;
    public bool ClearAlarms { get; set; }

    public string ClearAlarmsText { get; } = Strings.Lookup("Generic", "Clear Alarms");
}
