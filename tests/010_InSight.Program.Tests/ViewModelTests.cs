/*
 * Covers two view models' observable behaviour: how the received-image queue resizes after a
 * burst, and when a sync group's status change is announced.
 */
using System.ComponentModel;
using System.Reflection;
using InSight.UiMain.UiAerial;
using InSight.UiPerformanceDashboard;

namespace InSight.Program.Tests;

public class ViewModelTests
{
    [Fact]
    public async Task TheImageQueueDoublesItsSizeWhenABurstOfImagesArrives()
    {
        var queue = new ReceivedImageQueue(null);
        queue.Add("a.IIQ");
        queue.Add("b.IIQ");
        queue.Add("c.IIQ");
        // The wait gives the queue's background handling time to see the burst before Stop ends
        // it.
        await Task.Delay(1000);
        queue.Stop();
        // The queue size is private, so it is read by reflection; after three quick adds the test
        // expects 2.
        Assert.Equal(2, typeof(ReceivedImageQueue).GetField("_maxQueueSize", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(queue));
    }

    [Fact]
    public void TheSyncGroupStatusIsAnnouncedWhenCamerasArriveAndTheGroupCompletes()
    {
        var group = new SyncGroupMetricsViewModel();
        // The group is told to expect two cameras, so one arrival leaves it incomplete.
        group.Initialize(Guid.NewGuid(), "Manual", DateTime.UtcNow, 2);
        var changed = new List<string>();
        ((INotifyPropertyChanged)group).PropertyChanged += (_, e) => changed.Add(e.PropertyName);

        group.AddReceivedCamera("Left");
        Assert.Contains(nameof(group.StatusDisplay), changed);
        changed.Clear();
        group.MarkComplete(group.TriggerTime.AddMilliseconds(250));
        Assert.Contains(nameof(group.StatusDisplay), changed);
        // The status shows the time from trigger to completion, here 250 ms.
        Assert.Equal("Complete (250ms)", group.StatusDisplay);
    }
}
