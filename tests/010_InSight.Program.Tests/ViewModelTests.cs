using System.Reflection;
using InSight.UiMain.UiAerial;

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
        await Task.Delay(1000);
        queue.Stop();
        Assert.Equal(2, typeof(ReceivedImageQueue).GetField("_maxQueueSize", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(queue));
    }
}
