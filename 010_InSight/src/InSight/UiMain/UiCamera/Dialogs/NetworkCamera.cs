/*
 * Mutable name and IP address pair, both empty by default, filled in by the camera dialog.
 */
namespace InSight.UiMain.UiCamera.Dialogs;

public record NetworkCamera(string Name = "", string IpAddress = "")
{
    public string Name { get; set; } = Name;
    public string IpAddress { get; set; } = IpAddress;
}
