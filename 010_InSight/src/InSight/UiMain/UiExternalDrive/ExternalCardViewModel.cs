/*
 * Shows one detected drive as a clickable card, keeping its letter and name; a click raises
 * OpenCardEvent with the drive letter.
 */
using System;
using Caliburn.Micro;

namespace InSight.UiMain.UiExternalDrive;

class ExternalCardViewModel : PropertyChangedBase
{
  public ExternalCardViewModel(CardDetect.Abstract.DriveInformation driveInfo, String description)
  {
    DriveLetter = driveInfo.DriveLetter;
    Description = driveInfo.DriveName;
  }

  public String DriveLetter { get; }
  public String Description { get; }
  public event Action<String> OpenCardEvent;

  public void OnClick()
  {
    OpenCardEvent?.Invoke(this.DriveLetter);
  }
}
