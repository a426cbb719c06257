/*
 * Carries one received image object with its camera identifier, sequence number, capture time,
 * capture sequence Guid and hardware-trigger-test flag.
 */
namespace InSight.CaptureManagement;

public class CaptureImageReceivedEventArgs
{
    public string CameraId { get; set; }

    public object Image { get; set; }

    public uint SequenceNumber { get; set; }

    public DateTime CaptureTime { get; set; }

    public Guid CaptureSequenceId { get; set; }

    public bool IsHwTriggerTest { get; set; }
}
