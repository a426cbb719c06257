/*
 * Tracks an image through processing: not started, in progress, failed or completed.
 */
namespace InSight.Project
{
    enum ImageStatus
    {
        ProcessingNotStarted,
        Processing,
        ProcessingFailed,
        ProcessingCompleted,
    }
}
