/*
 * Merges the active alarms of every alarm list in the alarm manager into one bindable collection,
 * newest first. Each alarm is wrapped in a small display model. UpdateAlarmList rebuilds the
 * collection from scratch on each call, and nothing here listens for alarm changes, so callers
 * must call it again whenever alarms change.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.Camera.Alarms;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;

namespace InSight.UIAlarms;

internal class AlarmViewModel : PropertyChangedBase
{
    private readonly AlarmManager _alarmManager;

    public AlarmViewModel(AlarmManager alarmManager)
    {
        _alarmManager = alarmManager;
    }

    public ObservableCollection<UiAlarm> ActiveAlarms { get; } = new();

    public bool ClearAlarms { get; set; }

    public void UpdateAlarmList()
    {
        var x = new List<Alarm>();
        ActiveAlarms.Clear();
        foreach (var alarmList in _alarmManager.AlarmLists)
        {
            x.AddRange(alarmList.ActiveAlarms);
        }
        // Sorting by descending FirstTime puts the alarm that started most recently at the top.
        foreach (var a in x.OrderByDescending(a => a.FirstTime))
        {
            ActiveAlarms.Add(new UiAlarm(a));
        }

        NotifyOfPropertyChange(() => ActiveAlarms);
    }

    public string ClearAlarmsText { get; } = Strings.Lookup("Generic", "Clear Alarms");
}

internal class UiAlarm : PropertyChangedBase
{
    private readonly Alarm _alarm;

    public UiAlarm(Alarm alarm)
    {
        _alarm = alarm;
    }
    public string CameraName => _alarm.CameraProxy.DisplayName;
    public string Message => _alarm.Message;
    public DateTime FirstTime => _alarm.FirstTime;
    /// <summary>
    /// A single occurrence shows nothing, while an alarm with a Count of 3 shows "(3)".
    /// </summary>
    public string Count => _alarm.Count > 1 ? $"({_alarm.Count})" : string.Empty;
}
