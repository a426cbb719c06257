/*
 * Carries an extracted preview to event handlers: the file path, the camera id, the thumbnail, the
 * exposure deviation fields and the capture context. GpsWeekSeconds is read from the metadata and
 * is 0 when there is none.
 */
using InSight.Project;

namespace InSight.Camera.Services;
public class PreviewReadyEventArgs
{
    public string FilePath { get; init; }
    public string? CameraId { get; init; }

    public System.Windows.Media.Imaging.BitmapImage? Thumbnail { get; init; }

    internal ImageMetaData? MetaData { get; init; }
    public double GpsWeekSeconds => MetaData?.GpsWeekSeconds ?? 0;

    public float ExposureDeviation { get; init; }
    public bool ExposureDeviationValid { get; init; }

    internal CaptureContext CaptureContext { get; init; }
}
