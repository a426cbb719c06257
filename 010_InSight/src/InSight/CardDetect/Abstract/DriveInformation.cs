// ReSharper disable once CheckNamespace

namespace InSight.CardDetect.Abstract;

/// <summary>
/// Describes one external drive as listed by GetExternalDrives.
/// </summary>
internal struct DriveInformation
{
    public string DriveLetter;
    public string DriveName;
    public string Model;
}
