/*
 * Enumerates the readiness states reported for a camera, from Unknown to Error.
 */
namespace InSight.CaptureManagement;

public enum CameraReadiness
{
    Unknown,
    NotAvailable,
    NotConnected,
    NotReady,
    NoImageDirectory,
    Busy,
    Ready,
    Error
}
