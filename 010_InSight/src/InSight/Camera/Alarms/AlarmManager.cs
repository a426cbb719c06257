/*
 * Creates one AlarmList per camera proxy and subscribes to its add, remove and clear events. All
 * three are funnelled into a single AlarmListChanged event with no arguments, so a listener learns
 * only that something changed and must read AlarmLists again.
 */
namespace InSight.Camera.Alarms;

public class AlarmManager
{
    public List<AlarmList> AlarmLists { get; } = [];

    public event Action? AlarmListChanged;

    public AlarmManager()
    {
    }

    public AlarmList CreateAlarmList(CameraProxy cameraProxy)
    {
        var list = new AlarmList(cameraProxy);
        AlarmLists.Add(list);
        list.AlarmAdded += OnAlarmAdded;
        list.AlarmRemoved += OnAlarmRemoved;
        list.AlarmsCleared += OnAlarmsCleared;

        return list;
    }

    private void OnAlarmAdded(AlarmList list, Alarm alarm)
    {
        AlarmListChanged?.Invoke();
    }

    private void OnAlarmRemoved(AlarmList list, Alarm alarm)
    {
        AlarmListChanged?.Invoke();
    }

    private void OnAlarmsCleared(AlarmList list)
    {
        AlarmListChanged?.Invoke();
    }

    public void ClearAlarms()
    {
        // Each Clear is queued on the UI thread, so the lists may still hold alarms when this
        // method returns.
        foreach (var alarmList in AlarmLists) alarmList.Clear();
    }
}
