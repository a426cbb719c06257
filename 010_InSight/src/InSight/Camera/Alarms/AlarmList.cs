/*
 * Keeps one camera's alarms keyed by Alarm.Key and reports changes through events. The public add,
 * remove and clear methods only queue the real work on the UI thread through Caliburn.Micro's
 * Execute, so the dictionary changes and the event handlers run there. Removed alarms stay in
 * RemovedAlarms until Clear empties both collections.
 */
using Caliburn.Micro;

namespace InSight.Camera.Alarms;

public class AlarmList
{
    public AlarmList(CameraProxy cameraProxy)
    {
        CameraProxy = cameraProxy;
    }

    public Dictionary<int, Alarm> Alarms { get; } = new();

    public List<Alarm> RemovedAlarms { get; } = [];

    public event Action<AlarmList, Alarm>? AlarmAdded;
    public event Action<AlarmList, Alarm>? AlarmRemoved;
    public event Action<AlarmList>? AlarmsCleared;

    public Alarm AddAlarm(AlarmId id, bool doNotAddIfAlreadyInList = false, string? message = null)
    {
        // The alarm is built, and its warning logged, at once. The returned object may not be the
        // one that gets stored, because the deduplication step on the UI thread can increment an
        // existing alarm with the same id instead.
        var alarm = new Alarm(CameraProxy, id, message);
        Execute.BeginOnUIThread(() => DoAddAlarm(alarm, doNotAddIfAlreadyInList, message));
        return alarm;
    }

    public void RemoveAlarm(int key)
    {
        Execute.BeginOnUIThread(() => DoRemoveAlarm(key));
    }

    public void Clear()
    {
        Execute.BeginOnUIThread(DoClear);
    }

    private Alarm DoAddAlarm(Alarm alarm, bool doNotAddIfAlreadyInList = false, string? message = null)
    {
        if (doNotAddIfAlreadyInList)
        {
            // Only the first matching alarm is incremented. The new alarm is dropped, its key goes
            // unused, and AlarmAdded is not raised.
            var oldAlarms = Alarms.Values.Where(alarm1 => alarm1.Id == alarm.Id).ToList();
            if (oldAlarms.Any())
            {
                oldAlarms[0].Increment();
                return oldAlarms[0];
            }
        }

        Alarms.Add(alarm.Key, alarm);
        AlarmAdded?.Invoke(this, alarm);
        return alarm;
    }

    private void DoRemoveAlarm(int key)
    {
        if (Alarms.TryGetValue(key, out var alarm))
        {
            Alarms.Remove(key);
            RemovedAlarms.Add(alarm);
            AlarmRemoved?.Invoke(this, alarm);
        }
    }

    private void DoClear()
    {
        Alarms.Clear();
        RemovedAlarms.Clear();
        AlarmsCleared?.Invoke(this);
    }

    /// <summary>
    /// Returns a copied list, so callers can enumerate it while the dictionary changes.
    /// </summary>
    public List<Alarm> ActiveAlarms => Alarms.Values.ToList();

    public CameraProxy CameraProxy { get; }
}
